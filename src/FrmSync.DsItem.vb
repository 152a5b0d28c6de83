Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    Private Sub DS_GetItem()
        ' Set by any row that fails, and it keeps LastSyncDtItem from moving forward.
        Dim lFailed As Boolean

        Dim dr As SqlDataReader
        Dim rbDate As Date
        Dim jString As String
        Dim dTable As DataTable = New DataTable()
        ' Rows are numbered from 1 for the progress percentages, so the last row reports 100.
        Dim mcnt As Integer = 1
        Application.DoEvents()
        TimerAPI.Interval = mInterval

        Dim stTran As SqlTransaction
        ' Holds the local code given to a newly inserted item.
        Dim mCurrSNo As Long

        Try
            ' An exception from the check is logged and the sync goes on. A False result ends the
            ' sync at once.
            If CheckForInternetConnection() = False Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_DSItem_" & mStatusCode.ToString + ".txt", ex.Message)
        End Try

        Try
            ' The filter date is the stored LastSyncDtItem day, with any time part dropped by the
            ' round trip through text.
            dr = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtItem'")
            If dr.HasRows = True Then
                dr.Read()
                rbDate = Format(dr("Dt1"), "dd-MMM-yyyy")
            Else
                rbDate = "01-Apr-2016"
            End If
            dr.Close()

            ' The body carries the branch name and the filter date, and the reply rows come under
            ' DS_getitemsResult.
            jString = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(rbDate, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlDSGetItems, jString, "POST")

            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_DSItem_" & mStatusCode.ToString + ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("DS_getitemsResult")

            ' Rows are written only for a non-empty array and a 2xx status, so an empty reply
            ' leaves the stored date as it was.
            If mStrResponse IsNot Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then


                ' The first report is the count, then the loop reports percentages: for 4 rows,
                ' 25, 50, 75 and 100.
                BackgroundWorker1.ReportProgress(mjArr.Count)

                dTable = JsonConvert.DeserializeObject(Of DataTable)(mjArr.ToString)
                For Each dRow As DataRow In dTable.Rows
                    BackgroundWorker1.ReportProgress((100 / mjArr.Count) * mcnt)
                    Try
                        If db.State = ConnectionState.Closed Then Call Connect()
                        ' Each item has its own transaction, so a failing item rolls back alone.
                        stTran = db.BeginTransaction()
                        ' @p0 is the HO Code, @p1 on the fields in this order; text fields go as text, so an
                        ' empty one is stored as ''.
                        Dim lValues() As Object = {dRow("Code"), dRow("Name").ToString, dRow("Compcode"), dRow("Compname").ToString, dRow("Pack").ToString,
                                dRow("VAT"), dRow("Unit"), dRow("ItCase"), dRow("Inclusive").ToString, dRow("Expiry").ToString, dRow("Status").ToString,
                                dRow("ItemCat"), dRow("UnitType"), dRow("ItemGroup"), dRow("Barcode").ToString, dRow("HSNCode").ToString,
                                dRow("CGST"), dRow("SGST"), dRow("IGST"), dRow("GSTCess"), dRow("TrimName").ToString, dRow("Name1").ToString,
                                dRow("Name2").ToString, dRow("Name3").ToString, dRow("Name4").ToString, dRow("Name5").ToString, dRow("Defqty").ToString,
                                dRow("PresReq").ToString, dRow("MaxInvQty"), dRow("FDisP"), dRow("CurrentScm").ToString, dRow("ScmTo").ToString,
                                dRow("ScmFrom").ToString, dRow("CurrScm1"), dRow("CurrScm2"), dRow("Prate"), dRow("Srate"), dRow("Mrp")}
                        ' Items are matched by MatchedCodes against the service's Code. The whole
                        ' lValues array is passed, and the query reads only @p0.
                        dr = NewCommand("select * from item with (nolock) where MatchedCodes=@p0", stTran, lValues).ExecuteReader()
                        If dr.HasRows = True Then
                            ' The update sets @p1 through @p34, and leaves the local code,
                            ' MatchedCodes and the rates @p35 to @p37 to the statements below.
                            mStrsql = "update item set Name = @p1" _
                                & ",Compcode=@p2" _
                                & ",Compname=@p3" _
                                & ",Pack=@p4" _
                                & ",Vat=@p5" _
                                & ",Unit=@p6" _
                                & ",ItCase=@p7" _
                                & ",Inclusive=@p8" _
                                & ",Expiry=@p9" _
                                & ",status=@p10" _
                                & ",ItemCat=@p11" _
                                & ",UnitType=@p12" _
                                & "" _
                                & ",ItemGroup=@p13" _
                                & ",Barcode=@p14" _
                                & ",HSNCode=@p15" _
                                & ",CGST=@p16" _
                                & ",SGST=@p17" _
                                & ",IGST=@p18" _
                                & ",GSTCess=@p19" _
                                & ",TrimName=@p20" _
                                & ",Name1=@p21" _
                                & ",Name2=@p22" _
                                & ",Name3=@p23" _
                                & ",Name4=@p24" _
                                & ",Name5=@p25" _
                                & ",Defqty=@p26" _
                                & ",PresReq=@p27" _
                                & ",MaxInvQty=@p28" _
                                & ",Fdisp=@p29" _
                                & ",currentScm=@p30" _
                                & ",ScmTo=@p31" _
                                & ",ScmFrom=@p32" _
                                & ",CurrScm1=@p33" _
                                & ",CurrScm2=@p34" _
                                & " where MatchedCodes=@p0"
                            ' The reader is closed before any write runs on the same connection.
                            dr.Close()
                            NewCommand(mStrsql, stTran, lValues).ExecuteNonQuery()

                            ' Srate, Prate and Mrp are each set by their own statement keyed on
                            ' the service Code, inside the same transaction, so they commit or
                            ' roll back with the update.
                            NewCommand("update item set srate=@p0 where MatchedCodes=@p1", stTran, dRow("Srate"), dRow("Code")).ExecuteNonQuery()
                            NewCommand("update item set prate=@p0 where MatchedCodes=@p1", stTran, dRow("Prate"), dRow("Code")).ExecuteNonQuery()
                            NewCommand("update item set mrp=@p0 where MatchedCodes=@p1", stTran, dRow("Mrp"), dRow("Code")).ExecuteNonQuery()

                            ' Only when PresReq is exactly Y are FIFO batches with a non-zero bqty
                            ' repriced to the new Srate, found through the item's MatchedCodes.
                            If dRow.Item("PresReq").ToString = "Y" Then
                                NewCommand("update fifo set srate=@p0 where itemc in (select code from item where MatchedCodes=@p1) and bqty <> 0", stTran, dRow("Srate"), dRow("Code")).ExecuteNonQuery()
                            End If
                        Else

                            ' The local code is one above the highest in item, or 1 for an empty
                            ' table, read inside the transaction. The service Code is stored in
                            ' MatchedCodes instead.
                            mCurrSNo = gda.GetRecordsCount("select isnull(max(code),0) + 1 from item", stTran)
                            ' Column order differs from parameter order: expiry takes @p9 right
                            ' after name, prate, srate and mrp take @p35 to @p37, MatchedCodes
                            ' takes @p0, and saletype and BarcodeQty are fixed at 1.
                            mStrsql = "Insert into Item (code,name,expiry,compcode,compname,pack,vat,unit,itcase,inclusive,status,itemcat,unittype,itemgroup,prate,srate,mrp,barcode,hsncode,cgst,sgst,igst,gstcess,Trimname,Name1,Name2,Name3,Name4,Name5,MatchedCodes,saletype,BarcodeQty,Defqty,PresReq,MaxInvQty,Fdisp,currentScm,ScmTo,ScmFrom,CurrScm1,CurrScm2) values(" _
                                & " " & mCurrSNo & ",@p1,@p9,@p2" _
                                & ",@p3" _
                                & ",@p4,@p5" _
                                & ",@p6" _
                                & ",@p7" _
                                & ",@p8,@p10" _
                                & ",@p11" _
                                & ",@p12" _
                                & ",@p13" _
                                & ",@p35" _
                                & ",@p36" _
                                & ",@p37" _
                                & ",@p14" _
                                & ",@p15,@p16" _
                                & ",@p17" _
                                & ",@p18" _
                                & ",@p19" _
                                & ",@p20" _
                                & ",@p21" _
                                & ",@p22" _
                                & ",@p23" _
                                & ",@p24" _
                                & ",@p25" _
                                & ",@p0" _
                                & ",1,1,@p26,@p27,@p28" _
                                & ",@p29,@p30,@p31" _
                                & ",@p32,@p33,@p34)"
                            dr.Close()
                            NewCommand(mStrsql, stTran, lValues).ExecuteNonQuery()
                        End If
                        ' On the update path, this commit covers the field update, the three rate
                        ' updates and any FIFO repricing together.
                        stTran.Commit()
                    Catch ex As Exception
                        lFailed = True
                        ' An error after the select can leave the reader open, so it is closed
                        ' before the rollback.
                        If dr IsNot Nothing Then dr.Close()
                        If IsDBNull(stTran) = False Then
                            ' Once Commit has run, Connection is Nothing, so Rollback is only
                            ' attempted on a transaction still open.
                            If stTran IsNot Nothing AndAlso stTran.Connection IsNot Nothing Then stTran.Rollback()
                            CreateTextFile("Errlog_DSItem_" & mStatusCode.ToString + ".txt", ex.Message)
                        End If
                    End Try
                    ' The counter advances for failed rows too, so the final report is still 100.
                    mcnt = mcnt + 1
                Next
                ' LastSyncDtItem becomes today's date only when every row succeeded. It is
                ' replaced by a delete and an insert outside any transaction.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtItem'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtItem','" & Format(Now(), "dd-MMM-yyyy") & "')")
                End If


            End If
        Catch ex As Exception
            ' A failure outside the row loop, such as a reply that cannot be parsed, is logged and
            ' ends the sync without touching the stored date.
            CreateTextFile("Errlog_DSItem_" & mStatusCode.ToString + ".txt", ex.Message)
        End Try
    End Sub

End Class
