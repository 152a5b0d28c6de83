' Downloads internal orders for this branch from a web service and copies them into the local
' order tables. The orders go into a scratch table, zzTmpReceiveIO, where item codes and accounts
' are filled in and any rows that cannot be matched are removed. Each remaining group of rows gets
' a new order number and is written to Porder and PorderCount inside one transaction. The service
' is then asked to delete that order. The web calls share state through mStrResponse, mStatusCode,
' mjobj and mjArr, and SQL text is built in mStrsql. The scratch table is dropped before it is
' created and again at the end.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form


    Private Sub Internal_IO_Receive()

        Dim lsuppname As String

        Dim lRs As SqlDataReader
        Dim lTrx As SqlTransaction
        Dim Dt As New DataTable
        Dim lMaxOrderNo As Integer

        ' This value is stored in Uid on every staged row and is used later to find orders that
        ' were already received from this source.
        lsuppname = "Internal"
        Application.DoEvents()
        TimerAPI.Interval = mInterval

        Try
            ' An exception thrown by the connectivity check is swallowed, so the download is still
            ' attempted.
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_ReceiveIO.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception
        End Try
        Try

            Dim mData As String

            mData = "{""lSuppName"":""" & gBranchName & """,""lBranchCode"":""" & mBranchcode & """}"
            mStrResponse = methodRequest(mUrlDwldInternalIO, mData, "POST")
            ' On a status error, the response and status code are logged and nothing is staged;
            ' the Finally block still drops the scratch table.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_Order2.txt", mStrResponse & " " & mStatusCode)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("downloadinternalIOResult")

            ' Processing continues only when the result array has entries and the HTTP status is
            ' in the 2xx range.
            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                Try
                    ' Drops any scratch table left from an earlier run; the error raised when no
                    ' such table exists is ignored.
                    gda.InsertUpdateDeleteRecord("drop table zzTmpReceiveIO")
                Catch ex As Exception

                End Try
                ' SELECT INTO creates zzTmpReceiveIO with porder's columns and copies only porder
                ' rows whose Ordno is -999.
                gda.InsertUpdateDeleteRecord("select Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime into zzTmpReceiveIO from porder where Ordno = -999")
                ' Barcode and SenderUnit exist only to resolve Itemc and Acno below; they are not
                ' copied into Porder.
                gda.InsertUpdateDeleteRecord("alter table zzTmpReceiveIO add Barcode nvarchar(50),SenderUnit nvarchar(3)")
                BackgroundWorker1.ReportProgress(mjArr.Count)
                Dim orderList As IList(Of DataMember.Order) = mjArr.ToObject(Of IList(Of DataMember.Order))

                For Each order As DataMember.Order In orderList
                    ' One staged row is created per downloaded line. OrderNo fills both Ordno and
                    ' PorderNo, and Odt fills both odt and Orderdt. Itemc and Acno start at 0 and
                    ' are filled by the joins below. mTime is the current time in 12-hour format.
                    mStrsql = "Insert into zzTmpReceiveIO " &
                        "(Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime,Barcode,SenderUnit) " &
                        "values( @OrderNo" &
                        ",@OrderNo" &
                        ",@Odt,'00',0,0,@OrdQty,0,@Mrp,@Rate,'" & lsuppname &
                        "','N',@Odt,'" & Format(Now, "hh:mm tt") & "',@Barcode,@SenderUnit)"
                    Using lCmd As New SqlCommand(mStrsql, db)
                        ' ParamValue replaces a missing JSON field with an empty string, so every
                        ' parameter receives a value.
                        lCmd.Parameters.AddWithValue("@OrderNo", ParamValue(order.OrderNo))
                        lCmd.Parameters.AddWithValue("@Odt", ParamValue(order.Odt))
                        lCmd.Parameters.AddWithValue("@OrdQty", ParamValue(order.OrdQty))
                        lCmd.Parameters.AddWithValue("@Mrp", ParamValue(order.Mrp))
                        lCmd.Parameters.AddWithValue("@Rate", ParamValue(order.Rate))
                        lCmd.Parameters.AddWithValue("@Barcode", ParamValue(order.Barcode))
                        lCmd.Parameters.AddWithValue("@SenderUnit", ParamValue(order.SenderUnit))
                        lCmd.ExecuteNonQuery()
                    End Using
                Next
                ' Rows whose barcode matches no item keep Itemc 0, and the next statement deletes
                ' them.
                gda.InsertUpdateDeleteRecord("update z set z.itemc = i.Code from zzTmpReceiveIO z inner join item i on (z.Barcode=i.Barcode)")
                gda.InsertUpdateDeleteRecord("Delete from zzTmpReceiveIO where itemc = 0")
                ' Acno and Slcd come from the acm row whose branchcode equals SenderUnit, limited
                ' to CL or GL ledgers with a non-empty altercode; rows with no match keep Acno 0
                ' and are deleted.
                gda.InsertUpdateDeleteRecord("update z set z.Acno = a.code,z.slcd=a.slcd from zzTmpReceiveIO z inner join acm a on (z.Senderunit=a.branchcode)" & _
                                             " where a.slcd in ('CL','GL') and a.altercode <> ''")
                gda.InsertUpdateDeleteRecord("Delete from zzTmpReceiveIO where acno = 0")

                Try

                    ' Each distinct Porderno/odt/acno/slcd combination becomes one local order;
                    ' for example, three lines with Porderno 15 for the same date and account
                    ' become a single order.
                    mStrsql = "select distinct Porderno,odt,acno,slcd from zzTmpReceiveIO order by Porderno,odt"
                    Dt = gda.ExecuteDataTable(mStrsql)
                    If Dt.Rows.Count > 0 Then
                        For i = 0 To Dt.Rows.Count - 1
                            ' Looks in both porder and porderupd for this source's order with the
                            ' same number, account and date.
                            mStrsql = "select ordno from porder with (nolock) where uid='" & lsuppname & "' and Porderno=" & Dt.Rows(i)("Porderno").ToString &
                                " and acno=" & Dt.Rows(i)("acno").ToString & " and odt='" & Format(Dt.Rows(i)("odt"), "dd-MMM-yyyy") & "'" &
                                " union select ordno from porderupd with (nolock) where uid='" & lsuppname & "' and Porderno=" & Dt.Rows(i)("Porderno").ToString &
                                " and acno=" & Dt.Rows(i)("acno").ToString & " and odt='" & Format(Dt.Rows(i)("odt"), "dd-MMM-yyyy") & "'"
                            lRs = gda.GetRecords(mStrsql)
                            ' An order that already exists locally is not inserted again, but the
                            ' delete request is still sent so the service stops returning it.
                            If lRs.HasRows Then
                                lRs.Close()
                                mData = "{""lSuppName"":""" & gBranchName & """,""lBranchCode"": """ & mBranchcode & """,""lOrdno"": """ & Dt.Rows(i)("Porderno").ToString & """}"
                                mStrResponse = methodRequest(mUrlDeleteInternalIO, mData, "POST")
                                If CheckStatusErr() = True Then
                                    CreateTextFile("Errlog_ReceiveIODelete.txt", mStrResponse & " " & mStatusCode)
                                End If

                            Else
                                lRs.Close()

                                ' The counter update and both inserts share one transaction, so
                                ' the new number and the rows are committed together; for example,
                                ' if maxordno is 41, the order gets 42 and control stores 42.
                                lTrx = db.BeginTransaction
                                lMaxOrderNo = gda.GetRecordsCount("select isnull(maxordno,0) + 1 from control", lTrx)
                                gda.InsertUpdateDeleteRecord("update control set maxordno=" & lMaxOrderNo, lTrx)

                                mStrsql = "Insert into Porder (Ordno,PorderNo,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime) " &
                                " select " & lMaxOrderNo & ",Porderno,odt,Slcd,Acno,Itemc,Qty,FQty,Mrp,rate,Uid,Tag,Orderdt,mTime from zzTmpReceiveIO where Porderno=" & Dt.Rows(i)("Porderno").ToString &
                                " and acno=" & Dt.Rows(i)("acno").ToString & " and odt='" & Format(Dt.Rows(i)("odt"), "dd-MMM-yyyy") & "'"
                                gda.InsertUpdateDeleteRecord(mStrsql, lTrx)

                                ' Writes one header row per order: SMan is 0, Ordtype comes from
                                ' Uid, CustOrdNo keeps the downloaded order number, and
                                ' DownloadDate is today's date.
                                mStrsql = "insert into PorderCount(OrdNo,Odt,Acno,SMan,Tag,Ordtype,mTime,CustOrdNo,DownloadDate) " &
                                " select distinct " & lMaxOrderNo & ",odt,Acno,0,Tag,Uid,mTime,Porderno,'" & Format(Now, "dd-MMM-yy") & "'" &
                                " from zzTmpReceiveIO where Porderno=" & Dt.Rows(i)("Porderno").ToString &
                                " and acno=" & Dt.Rows(i)("acno").ToString & " and odt='" & Format(Dt.Rows(i)("odt"), "dd-MMM-yyyy") & "'"
                                gda.InsertUpdateDeleteRecord(mStrsql, lTrx)


                                ' The commit comes before the delete request. If that request
                                ' fails, the next run finds the order in porder and only repeats
                                ' the delete.
                                lTrx.Commit()
                                ' Clearing lTrx after the commit keeps the Catch block from
                                ' rolling back a transaction that is already committed when a
                                ' later step fails.
                                lTrx = Nothing
                                mData = "{""lSuppName"":""" & gBranchName & """,""lBranchCode"": """ & mBranchcode & """,""lOrdno"": """ & Dt.Rows(i)("Porderno").ToString & """}"
                                mStrResponse = methodRequest(mUrlDeleteInternalIO, mData, "POST")
                                If CheckStatusErr() = True Then
                                    CreateTextFile("Errlog_ReceiveIODelete.txt", mStrResponse & " " & mStatusCode)
                                End If

                            End If
                        Next
                    End If
                Catch Ex As Exception
                    ' The first exception ends the loop. The last SQL text is logged, and any open
                    ' transaction is rolled back, so the remaining groups wait for the next run.
                    If Not IsDBNull(lTrx) Then
                        CreateTextFile("Errlog_ReceiveIOTransaction.txt", mStrsql & vbCrLf & Ex.Message)
                        If lTrx IsNot Nothing Then
                            lTrx.Rollback()
                        End If
                    End If
                End Try


            End If

        Catch ex As Exception
            ' The status code is added to the log file name to show which HTTP result preceded the
            ' failure.
            CreateTextFile("Errlog_ReceiveIO_End_" & mStatusCode.ToString & ".txt", ex.Message)
        Finally
            Try
                ' Runs on every path out of the outer Try, including the early exit after a status
                ' error.
                gda.InsertUpdateDeleteRecord("drop table zzTmpReceiveIO")
            Catch ex As Exception

            End Try

        End Try

    End Sub

    ''' <summary>
    ''' Turns Nothing into an empty string and returns every other value unchanged.
    ''' </summary>
    Private Shared Function ParamValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return String.Empty
        End If
        Return value
    End Function


End Class
