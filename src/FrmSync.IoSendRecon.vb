' Four routines on this form push inter-branch order data from local SQL Server tables to HTTP
' endpoints and flag what was accepted. Each one checks connectivity, snapshots qualifying rows
' into a scratch zzTmp table, and posts them as JSON through methodRequest, repeating on status 5.
' It then flags the source rows in a transaction and drops the snapshot in a Finally block.
' Internal_IO_Send moves PorderSL lines from StndUpDown 'P' to 'U', and Recon_SendIO picks up only
' 'U' orders, so an order is reconciled only after it has been uploaded. ListOfItems and
' Recon_SendIO page through their snapshot 1000 rows at a time by Recid, while Recon_ReceiveIO
' posts one row per call. All of them write the shared form fields mStrsql and mStrResponse, read
' mStatusCode right after each request, and reset TimerAPI.Interval.
Imports System.Deployment.Application
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.ServiceModel.Description
Imports System.Threading
Imports System.ComponentModel
Imports Ionic.Zip
Imports System.Security

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reports open purchase-order lines to mUrlloi: received less than ordered, tag not 'N' or
    ''' '*', not yet reconciled, and a supplier with a branch code. It then sets StndRecon = 'Y' on
    ''' porder rows sharing Ordno, odt and acno with a sent row.
    ''' </summary>
    Private Sub ListOfItems()
        Dim lTries As Integer
        Dim dt As New DataTable
        Dim oMid, oCnt, oStart, oRow, oRecid As Integer
        Dim oJson, oRowCount As String
        Dim tran As SqlTransaction

        Application.DoEvents()
        TimerAPI.Interval = mInterval
        oRow = 1000
        Try
            ' If the check itself throws, the empty Catch lets the run carry on as if connected.
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_LOI.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception

        End Try
        oCnt = gda.GetRecordsCount("Select count(*) from porder p with (nolock) inner join acm a with (nolock)  on (p.acno=a.code and p.slcd=a.slcd) where p.tag <> 'N'and p.tag <> '*' and p.QtyRecd < p.qty and (StndRecon <> 'Y' or StndRecon is null) and a.branchcode <> '' ")
        ' Assigning the Double quotient to an Integer rounds it, with .5 going to even, so the
        ' next test bumps it up to a ceiling: 1200 rows gives 1.2 → 1 → 2 batches, 2500 gives 2.5
        ' → 2 → 3, and 1500 gives 1.5 → 2 and stays 2.
        oMid = oCnt / oRow
        If oMid < oCnt / oRow Then
            oMid += 1
        End If
        Try
            ' Clears a snapshot left by an earlier run; the Catch swallows the error raised when
            ' the table does not exist.
            gda.InsertUpdateDeleteRecord("drop table zzTmpLOI")
        Catch ex As Exception

        End Try
        ' Returning here skips the Finally below, but the old snapshot is already dropped and no
        ' new one has been made yet.
        If oCnt = 0 Then Exit Sub
        Try
            gda.InsertUpdateDeleteRecord("select p.Ordno,p.odt,p.Itemc,p.qty,p.QtyRecd,i.Name,a.branchcode,p.acno,i.Barcode,i.Pack into zzTmpLOI from porder p with (nolock) inner join acm a with (nolock) on (p.acno=a.code and p.slcd=a.slcd) inner join item i on (p.itemc=i.code) where p.tag <> 'N'and p.tag <> '*' and p.QtyRecd < p.qty and (StndRecon <> 'Y' or StndRecon is null) and a.branchcode <> ''")
            ' The identity column added after SELECT INTO numbers the snapshot rows from 1 and is
            ' the key for the paging below.
            gda.InsertUpdateDeleteRecord("alter table zzTmpLOI add Recid integer identity")

            BackgroundWorker1.ReportProgress(oMid)
            For oStart = 1 To oMid
                ' Percent done after each batch: with 3 batches this reports 33, 67 and 100.
                BackgroundWorker1.ReportProgress(100 / oMid * oStart)
                oJson = ""
                oRowCount = ""
                dt.Rows.Clear()
                ' Keyset paging: oRecid starts at 0 and holds the last Recid sent, so each query
                ' takes the next 1000 rows in Recid order. Quotes in the branch values are doubled
                ' to keep the SQL literals intact.
                mStrsql = "select  Top " & oRow & " '" & Replace(gBranchName, "'", "''") & "' as SuppName,'" & Replace(mBranchcode, "'", "''") & "' as [ReceiverUnit],isnull(s.branchcode,'') as [SenderUnit], s.Ordno as [OrderNo],s.odt as [Odt],s.Itemc as [Itemc],s.qty as [OrdQty],s.QtyRecd as [RecdQty],isnull(s.Name,'') as [Name], s.acno as [Acno],Recid,isnull(s.Barcode,'') as [Barcode],isnull(s.Pack,'') as [Pack] from zzTmpLOI s where Recid >" & oRecid & " order by Recid "
                dt = gda.ExecuteDataTable(mStrsql)

                If dt.Rows.Count > 0 Then
                    ' Newtonsoft writes a DataTable as a JSON array with one object per row, keyed
                    ' by the column aliases.
                    oJson = JsonConvert.SerializeObject(dt)
                    ' The Recid string is converted implicitly to Integer for the next page's
                    ' filter.
                    oRecid = dt.Rows(dt.Rows.Count - 1)("Recid").ToString()
                    lTries = 0
RepeatApi1:
                    mStrResponse = methodRequest(mUrlloi, oJson, "POST")
                    ' Status 5 repeats the same request a second later, up to five tries in all; a
                    ' status 5 still there is an error. Any other status falls through to the error
                    ' check.
                    lTries += 1
                    If mStatusCode = 5 And lTries < 5 Then
                        Thread.Sleep(1000)
                        GoTo RepeatApi1
                    End If

                    ' A failing batch ends the run; the Finally still drops the snapshot. No
                    ' StndRecon flag is set, so the whole set is sent again next time, including
                    ' batches already accepted.
                    If CheckStatusErr() = True Then
                        CreateTextFile("Errlog_LOI_" & mStatusCode.ToString() & ".txt", mStrResponse)
                        Exit Sub
                    End If
                End If
                dt.Dispose()
            Next
            Try
                tran = db.BeginTransaction
                ' Reached only after every batch was accepted.
                gda.InsertUpdateDeleteRecord("update p set p.StndRecon = 'Y' from porder p inner join zzTmpLOI t on (p.Ordno=t.Ordno and p.odt=t.odt and p.acno=t.acno)", tran)
                tran.Commit()
            Catch ex As Exception
                ' tran is Nothing if BeginTransaction threw, and a committed transaction's
                ' Connection is Nothing, so a rollback is tried only on a transaction still open.
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            End Try
        Catch ex As Exception
            CreateTextFile("Errlog_LOI_End_" & mStatusCode.ToString() & ".txt", ex.Message)
        Finally
            Try
                ' Finally runs on every exit from the Try, including the Exit Sub calls, so the
                ' snapshot is dropped after a failure as well as after success.
                gda.InsertUpdateDeleteRecord("drop table zzTmpLOI")
            Catch ex As Exception

            End Try
            dt.Dispose()
            dt = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Sends one summary row to mUrlSTNDRecon for each uploaded ('U') PorderSL order that is not
    ''' yet reconciled, then marks those orders StndRecon = 'Y'.
    ''' </summary>
    Private Sub Recon_SendIO()
        Dim lTries As Integer
        Dim dt As New DataTable
        Dim oMid, oCnt, oStart, oRow, oRecid As Integer
        Dim oJson, oRowCount As String
        Dim tran As SqlTransaction

        Application.DoEvents()
        TimerAPI.Interval = mInterval
        oRow = 1000
        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_STNDIOSend.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception

        End Try
        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpSTNDRecon_SendIO")
        Catch ex As Exception

        End Try
        ' SELECT INTO builds the snapshot and the trailing SELECT returns it in the same call, so
        ' the row count is the number of orders. DISTINCT collapses an order's lines because every
        ' column is per order, and Amt sums ordvalue over all of that order's lines.
        dt = gda.ExecuteDataTable("Select distinct '" & Replace(mBranchcode, "'", "''") & "' as [ReceiverUnit], isnull(a.branchcode,'') as [SenderUnit], 'IO' as Vtype, p.Odt as Vdt,p.Ordno as Vno,(select sum(ordvalue) from PorderSL p1 where p.Ordno = p1.Ordno and p.odt=p1.odt and p.acno = p1.acno) as Amt into zzTmpSTNDRecon_SendIO from PorderSL p with (nolock) inner join acm a with (nolock) on (p.acno = a.code and p.slcd = a.slcd) where p.StndUpDown = 'U' and a.BranchCode <> '' and (p.StndRecon <> 'Y' or p.StndRecon is null);select * from zzTmpSTNDRecon_SendIO")

        oCnt = dt.Rows.Count
        oMid = oCnt / oRow
        If oMid < oCnt / oRow Then
            oMid += 1
        End If
        ' Returning here, before the Try, leaves the empty zzTmpSTNDRecon_SendIO in place until
        ' the drop at the start of the next run.
        If oCnt = 0 Then Exit Sub
        dt.Dispose()
        dt = New DataTable
        Try
            gda.InsertUpdateDeleteRecord("alter table zzTmpSTNDRecon_SendIO add Recid integer identity")

            BackgroundWorker1.ReportProgress(oMid)
            For oStart = 1 To oMid
                BackgroundWorker1.ReportProgress(100 / oMid * oStart)
                oJson = ""
                oRowCount = ""
                dt.Rows.Clear()
                ' GenTime uses style 108 (hh:mi:ss) cut to char(5), giving the hours and minutes
                ' of the server clock.
                mStrsql = "select  Top " & oRow & " '" & Replace(gBranchName, "'", "''") & "' as SuppName,[SenderUnit],[ReceiverUnit],[Vtype],[Vdt],Convert(int,vno) as[Vno],[Amt], CONVERT(char(5),GETDATE(),108) as [GenTime],Recid from zzTmpSTNDRecon_SendIO s where Recid >" & oRecid & " order by Recid "
                dt = gda.ExecuteDataTable(mStrsql)

                If dt.Rows.Count > 0 Then
                    oJson = JsonConvert.SerializeObject(dt)
                    oRecid = dt.Rows(dt.Rows.Count - 1)("Recid").ToString()
                    lTries = 0
RepeatApi1:
                    mStrResponse = methodRequest(mUrlSTNDRecon, oJson, "POST")
                    lTries += 1
                    If mStatusCode = 5 And lTries < 5 Then
                        Thread.Sleep(1000)
                        GoTo RepeatApi1
                    End If

                    ' As in ListOfItems, one failed batch leaves every order in the snapshot
                    ' unflagged.
                    If CheckStatusErr() = True Then
                        CreateTextFile("Errlog_STNDReconSendIO_" & mStatusCode.ToString() & ".txt", mStrResponse)
                        Exit Sub
                    End If
                End If
                dt.Dispose()
            Next
            Try
                tran = db.BeginTransaction
                ' Matches PorderSL rows on date and order number only, restricted to 'U' lines.
                gda.InsertUpdateDeleteRecord("update p set p.StndRecon = 'Y' from PorderSL p inner join zzTmpSTNDRecon_SendIO t on (p.odt=t.vdt and p.ordno=t.vno) where p.StndUpDown = 'U'", tran)
                tran.Commit()
            Catch ex As Exception
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            End Try
        Catch ex As Exception
            CreateTextFile("Errlog_STNDReconSend_End_" & mStatusCode.ToString() & ".txt", ex.Message)
        Finally
            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpSTNDRecon_SendIO")
            Catch ex As Exception

            End Try
            dt.Dispose()
            dt = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Reports received internal orders to mUrlSTNDRecon one at a time: Pordercount rows tagged 'Y'
    ''' that have a customer order number and are not yet reconciled. CustOrdNo is sent as Vno and
    ''' Amt is 0, and only orders the server confirms are flagged.
    ''' </summary>
    Private Sub Recon_ReceiveIO()
        Dim lTries As Integer
        Dim oJson As String
        Dim tran As SqlTransaction
        Dim jmsg As JObject
        Dim oOrderNo, oCnt As Integer
        Dim oVdt As String
        Dim dt As New DataTable

        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_STNDIOReceive.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception

        End Try
        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpSTNDRecon_ReceiveIO")
        Catch ex As Exception

        End Try
        ' Recon starts empty and becomes 'Y' for an order once the API confirms it; the final
        ' update reads that flag.
        dt = gda.ExecuteDataTable("Select '" & Replace(mBranchcode, "'", "''") & "' as [ReceiverUnit], isnull(a.branchcode,'') as [SenderUnit], 'IO-RECEIVE' as Vtype, p.Odt as Vdt,p.CustOrdNo as Vno,0 as Amt, p.Ordno,'' as Recon into zzTmpSTNDRecon_ReceiveIO from Pordercount p with (nolock) inner join acm a with (nolock) on (p.acno = a.code) where p.Tag = 'Y' and a.BranchCode <> '' and p.CustOrdNo <> '' and (p.StndRecon <> 'Y' or p.StndRecon is null);select * from zzTmpSTNDRecon_ReceiveIO")

        oCnt = dt.Rows.Count
        If oCnt = 0 Then Exit Sub
        dt.Dispose()
        dt = New DataTable
        Try
            mStrsql = "select '" & Replace(gBranchName, "'", "''") & "' as SuppName,[SenderUnit],[ReceiverUnit],[Vtype],[Vdt],[Vno],[Amt], CONVERT(char(5),GETDATE(),108) as [RecdTime],Ordno from zzTmpSTNDRecon_ReceiveIO s "
            dt = gda.ExecuteDataTable(mStrsql)

            BackgroundWorker1.ReportProgress(dt.Rows.Count)
            For oStart = 1 To dt.Rows.Count
                BackgroundWorker1.ReportProgress(100 / dt.Rows.Count * oStart)

                ' Builds one JSON object from the current row, with one property per column. It is
                ' wrapped in brackets below so the endpoint gets a one-element array, like the
                ' batch senders post.
                oJson = New JObject(dt.Columns.Cast(Of Data.DataColumn)().[Select](Function(column) New JProperty(column.ColumnName, dt.Rows(oStart - 1)(column.ColumnName)))).ToString(Formatting.None)
                oOrderNo = dt.Rows(oStart - 1)("Ordno")
                ' Formats the date as day, abbreviated month name and four-digit year for the SQL
                ' literal in the temp-table update.
                oVdt = Format(dt.Rows(oStart - 1)("Vdt"), "dd-MMM-yyyy")
                lTries = 0
RepeatApi2:
                mStrResponse = methodRequest(mUrlSTNDRecon, "[" & oJson & "]", "POST")
                lTries += 1
                If mStatusCode = 5 And lTries < 5 Then
                    Thread.Sleep(1000)
                    GoTo RepeatApi2
                End If
                ' Unlike the batch senders, a failed row is only logged and the loop moves on.
                ' That order stays unflagged and is sent again next run.
                If CheckStatusErr() = True Then
                    CreateTextFile("Errlog_STNDReconReceiveIO_" & mStatusCode.ToString() & ".txt", mStrResponse)
                Else
                    jmsg = JObject.Parse(mStrResponse)
                    ' A response that is not a JSON object or has no Serials throws here and jumps
                    ' to the outer Catch. The remaining rows and the final StndRecon update are
                    ' then skipped for this run.
                    If (Not jmsg Is Nothing) And jmsg("Serials").ToString() <> "0" Then
                        gda.InsertUpdateDeleteRecord("update zzTmpSTNDRecon_ReceiveIO set Recon = 'Y' where Ordno=" & oOrderNo & " and vdt='" & Replace(oVdt, "'", "''") & "'")
                    End If
                End If
            Next
            dt.Dispose()
            Try
                tran = db.BeginTransaction
                ' Flags only the orders confirmed above, matched by date and Ordno.
                gda.InsertUpdateDeleteRecord("update p set p.StndRecon = 'Y' from Pordercount p inner join zzTmpSTNDRecon_ReceiveIO t on (p.odt=t.vdt and p.Ordno=t.Ordno) where t.Recon = 'Y'", tran)
                tran.Commit()
            Catch ex As Exception
                If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
            End Try
        Catch ex As Exception
            CreateTextFile("Errlog_STNDReconReceive_End_" & mStatusCode.ToString() & ".txt", ex.Message)
        Finally
            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpSTNDRecon_ReceiveIO")
            Catch ex As Exception

            End Try
            dt.Dispose()
            dt = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Uploads pending ('P') PorderSL lines to mUrlUploadInternalIO, one order per request, with
    ''' item barcode, quantity, rate and MRP. Each accepted order's lines are set to 'U', which
    ''' makes them eligible for Recon_SendIO. Here this branch is the SenderUnit and the supplier's
    ''' branch is the ReceiverUnit.
    ''' </summary>
    Private Sub Internal_IO_Send()
        Dim lTries As Integer
        Dim dt, dt1 As New DataTable
        Dim tran As SqlTransaction
        Dim oRowStore, oRow As Integer
        Dim oJson As String


        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_SendIO.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception

        End Try
        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpSendIO")
        Catch ex As Exception

        End Try
        ' The snapshot has one row per order line; no Recid is added because sending is grouped by
        ' order.
        dt = gda.ExecuteDataTable("Select '" & Replace(mBranchcode, "'", "''") & "' as [SenderUnit], isnull(a.branchcode,'') as [ReceiverUnit],p.Odt,Convert(int,p.Ordno) as OrderNo,p.Qty as OrdQty,p.Rate,p.Mrp, i.Barcode into zzTmpSendIO from PorderSL p with (nolock) inner join acm a with (nolock) on (p.acno = a.code and p.slcd = a.slcd) inner join Item i on (p.itemc=i.code) where p.StndUpDown = 'P' and a.BranchCode <> '' ;select * from zzTmpSendIO")
        oRowStore = dt.Rows.Count
        If oRowStore = 0 Then Exit Sub
        dt.Dispose()
        dt = New DataTable
        Try
            BackgroundWorker1.ReportProgress(oRowStore)
            ' One row per order; each iteration selects and posts that order's lines as a single
            ' JSON array.
            mStrsql = "select distinct SenderUnit,ReceiverUnit,OrderNo,Odt from zzTmpSendIO order by SenderUnit,ReceiverUnit,OrderNo,Odt"
            dt = gda.ExecuteDataTable(mStrsql)
            For oRow = 0 To dt.Rows.Count - 1
                ' Progress is reported before sending and starts at 0, so 4 orders report 0, 25,
                ' 50 and 75.
                BackgroundWorker1.ReportProgress(100 / dt.Rows.Count * oRow)
                dt1.Dispose()
                dt1.Rows.Clear()
                mStrsql = "select '" & Replace(gBranchName, "'", "''") & "' as SuppName,[SenderUnit],[ReceiverUnit], Odt,OrderNo,Rate,Mrp,OrdQty,Barcode from zzTmpSendIO s where" &
                          " SenderUnit = '" & Replace(dt.Rows(oRow)("SenderUnit").ToString(), "'", "''") & "'" &
                          " and ReceiverUnit = '" & Replace(dt.Rows(oRow)("ReceiverUnit").ToString(), "'", "''") & "'" &
                          " and OrderNo = " & dt.Rows(oRow)("OrderNo") &
                          " and Odt = '" & Format(dt.Rows(oRow)("Odt"), "dd-MMM-yyyy") & "'"
                dt1 = gda.ExecuteDataTable(mStrsql)
                oJson = JsonConvert.SerializeObject(dt1)

                lTries = 0
RepeatApi3:
                mStrResponse = methodRequest(mUrlUploadInternalIO, oJson, "POST")
                lTries += 1
                If mStatusCode = 5 And lTries < 5 Then
                    Thread.Sleep(1000)
                    GoTo RepeatApi3
                End If
                ' A failure stops the run. Orders already committed as 'U' stay flagged, and the
                ' rest are sent next run.
                If CheckStatusErr() = True Then
                    CreateTextFile("Errlog_SendIO_" & mStatusCode.ToString() & ".txt", mStrResponse)
                    dt1.Dispose()
                    dt1.Rows.Clear()
                    Exit Sub
                End If

                Try
                    ' Each accepted order is committed on its own, so a later failure does not
                    ' undo it.
                    tran = db.BeginTransaction
                    ' Filters by Ordno and Odt only, not by the unit pair, and touches only lines
                    ' still 'P'.
                    gda.InsertUpdateDeleteRecord("update p set p.StndUpDown = 'U' from PorderSL p where p.StndUpDown = 'P' and Ordno=" & dt.Rows(oRow)("OrderNo") &
                          " and Odt = '" & Format(dt.Rows(oRow)("Odt"), "dd-MMM-yyyy") & "'", tran)
                    tran.Commit()
                Catch ex As Exception
                    ' If BeginTransaction threw, tran still holds the previous order's committed
                    ' transaction. Its Connection is then Nothing, so no rollback is tried.
                    If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                End Try

            Next
        Catch ex As Exception
            CreateTextFile("Errlog_SendIO_End_" & mStatusCode.ToString() & ".txt", ex.Message)
        Finally
            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpSendIO")
            Catch ex As Exception

            End Try
            dt.Dispose()
            dt = Nothing
        End Try
    End Sub

End Class
