' Pulls account groups and account extras from web service endpoints into local SQL Server tables,
' asks the service to create a unit, and pushes rows of salepurchase1 whose StndRecon is 'P' to a
' service, marking them 'Y' once sent or accepted. Each method follows the same path: check
' connectivity, build a JSON body from gBranchName, call methodRequest, test CheckStatusErr, then
' act on the shared form fields mStrResponse, mStatusCode, mjobj, mjArr and mStrsql over the
' shared connection db. Progress goes through BackgroundWorker1.ReportProgress, first as a count
' and then as percentages per row or batch. Errors go to text log files whose names carry
' mStatusCode. The two reconciliation methods stage their rows in a scratch table that is dropped
' both before and after the run.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fetches groups changed since the date stored in the modulename row 'LastSyncDtBalSheet' and
    ''' upserts each one into groupmst, matched on Altercode, each in its own transaction.
    ''' </summary>
    Private Sub WS_GetBalanceSheetGrp()
        ' Set only in the per-row Catch; it stops the stored sync date from moving, so a run with
        ' any failed row asks for the same date range again next time.
        Dim lFailed As Boolean
        ' Starts at 1 so the percentage for the last row is 100; with 4 rows the reports are
        ' CInt(25), CInt(50), CInt(75) and CInt(100).
        Dim vTotcnt As Integer = 1
        Dim mGrpcode As Integer = 0
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            ' When offline the method returns before touching the database; if the check itself
            ' throws, the error is logged and the method carries on.
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_BalSheet.txt", ex.Message)
        End Try

        Dim mLocTrans As SqlTransaction
        Dim Dr As SqlDataReader
        Try
            Dr = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtBalSheet'")
            Dim LastSynchDt As Date
            If Dr.HasRows Then
                Dr.Read()
                ' Formatting to a dd-MMM-yyyy string and assigning back to a Date drops any time
                ' part of Dt1.
                LastSynchDt = Format(Dr("Dt1"), "dd-MMM-yyyy")
            Else
                ' With no stored row the first sync requests everything from this fixed date
                ' onward.
                LastSynchDt = "01-Apr-2016"
            End If
            Dr.Close()

            Dim mJSONString As String = "{""lSuppName"":""" + gBranchName + """,""lDate"":""" + Format(LastSynchDt, "dd-MMM-yyyy") + """}"
            mStrResponse = methodRequest(mUrlWSGetBalanceSheet, mJSONString, "POST")

            ' On an error status the raw response is logged and no row is read or written.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_BalSheet_" + mStatusCode.ToString + ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = Newtonsoft.Json.Linq.JObject.Parse(mStrResponse)
            ' JObject.GetValue returns Nothing for an absent key, in which case the Count test
            ' below throws and the outer Catch logs it.
            mjArr = mjobj.GetValue("BalanceSheetResult")

            ' And evaluates every part; the block runs only for a non-empty array with a 2xx
            ' status, so an empty result leaves the sync date where it was.
            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                'Insert data

                BackgroundWorker1.ReportProgress(mjArr.Count)
                ' The result array is deserialised in one step; a field type mismatch throws here
                ' and is caught by the outer handler, skipping every row.
                Dim lists As IList(Of DataMember.GroupMst) = mjArr.ToObject(Of IList(Of DataMember.GroupMst))

                ' One transaction per group, so a failure rolls back only that row and the loop
                ' moves on to the next.
                For Each obj As DataMember.GroupMst In lists
                    BackgroundWorker1.ReportProgress(CInt(100 / mjArr.Count * vTotcnt))

                    Try
                        ' The connection is reopened if closed, because BeginTransaction needs an
                        ' open connection.
                        If db.State = ConnectionState.Closed Then Connect()
                        mLocTrans = db.BeginTransaction
                        ' Quotes in Altercode are doubled because the value is spliced into the
                        ' SQL text rather than bound.
                        Dr = gda.GetRecords("select * from groupmst with (nolock) where Altercode='" + Replace(obj.Altercode, "'", "''") + "'", mLocTrans)
                        Dim mCmd As SqlCommand
                        ' An existing row keeps its local code and has SyncTag cleared.
                        If Dr.HasRows Then
                            Dr.Read()
                            mStrsql = "update groupmst set Name = @Name,Trimname=@TrimName,Under=@Under" _
                            & ",SyncTag='' where code=@Code and Altercode=@Altercode"
                            mCmd = New SqlCommand(mStrsql, db, mLocTrans)
                            mCmd.Parameters.AddWithValue("@Code", Dr("code").ToString)
                        Else
                            ' The next code is the highest existing code plus one, read inside the
                            ' transaction; a highest code of 1005 gives 1006.
                            mGrpcode = gda.GetRecordsCount("select MAX(isnull(code,1000)+1) as [Code] from groupmst with(nolock)", mLocTrans)
                            ' Any result below 1000 is lifted to 1001, so a highest code of 500,
                            ' which yields 501, still gives 1001.
                            mGrpcode = IIf(mGrpcode < 1000, 1001, mGrpcode)
                            mStrsql = "Insert into groupmst (Code,Name,TrimName,Under,Altercode) values(@Code,@Name,@TrimName,@Under,@Altercode)"
                            mCmd = New SqlCommand(mStrsql, db, mLocTrans)
                            mCmd.Parameters.AddWithValue("@Code", mGrpcode)
                        End If
                        mCmd.Parameters.AddWithValue("@Name", obj.Name)
                        mCmd.Parameters.AddWithValue("@TrimName", obj.TrimName)
                        mCmd.Parameters.AddWithValue("@Under", obj.Under)
                        mCmd.Parameters.AddWithValue("@Altercode", obj.Altercode)
                        ' The reader must be closed before ExecuteNonQuery, since a SqlConnection
                        ' without MARS cannot run a command while a reader is open.
                        Dr.Close()

                        mCmd.ExecuteNonQuery()
                        mLocTrans.Commit()
                    Catch ex As Exception
                        lFailed = True
                        ' Rollback is attempted only while the transaction is still bound to a
                        ' connection; after a commit or rollback its Connection is Nothing.
                        If IsDBNull(mLocTrans) = False Then
                            If mLocTrans IsNot Nothing AndAlso mLocTrans.Connection IsNot Nothing Then mLocTrans.Rollback()
                            CreateTextFile("Errlog_BalSheet_" + mStatusCode.ToString + ".txt", ex.Message)
                        End If
                    End Try
                    ' Counted for failed rows too, so the percentage keeps pace with the loop.
                    vTotcnt = vTotcnt + 1
                Next

                'delete existing data
                If Not lFailed Then
                    ' The stored date is replaced by a delete followed by an insert, neither
                    ' inside a transaction.
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtBalSheet'")
                    ' Written after the loop when no row failed. The next call sends today's date
                    ' as lDate.
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtBalSheet','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_BalSheet_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fetches account extras changed since mLastAcmSyncDt and updates AcmExtra only for accounts
    ''' already present locally in Acm; it never inserts and never stores a new sync date.
    ''' </summary>
    Private Sub WS_GetAcmExtra()
        Dim vTotcnt As Integer = 1
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_WSAcmExtra_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try

        Dim mLocTrans As SqlTransaction
        Dim Dr As SqlDataReader, mCustcat As Integer
        Try
            ' The date comes from the field mLastAcmSyncDt rather than from a modulename row.
            Dim mJSONString As String = "{""lSuppName"":""" + gBranchName + """,""lDate"":""" + Format(mLastAcmSyncDt, "dd-MMM-yyyy") + """}"
            mStrResponse = methodRequest(mUrlWSGetAcmEx, mJSONString, "POST")

            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_WSAcmExtra_" + mStatusCode.ToString + ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = Newtonsoft.Json.Linq.JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("AcmExtraResult")

            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                'Insert data

                BackgroundWorker1.ReportProgress(mjArr.Count)
                Dim lists As IList(Of DataMember.AcmExtra) = mjArr.ToObject(Of IList(Of DataMember.AcmExtra))

                For Each obj As DataMember.AcmExtra In lists
                    BackgroundWorker1.ReportProgress(CInt(100 / mjArr.Count * vTotcnt))

                    Try
                        If db.State = ConnectionState.Closed Then Connect()
                        mLocTrans = db.BeginTransaction
                        ' CustCat takes the local code of the CC master matching CCAltercode, or 0
                        ' when CCAltercode is empty or unknown, as GetAcmExtra does.
                        mCustcat = 0
                        If obj.CCAltercode <> "" Then
                            mCustcat = GetAcmLookup("select code from master with (nolock) where altercode=@p0 and slcd = 'CC'", mLocTrans, obj.CCAltercode)
                        End If
                        ' An account is matched by its service Code, converted to a string and
                        ' compared with HoCode, together with Slcd.
                        Dim mSelCmd As New SqlCommand("select * from Acm with (nolock) where HoCode=@HoCode and slcd=@Slcd", db, mLocTrans)
                        mSelCmd.Parameters.AddWithValue("@HoCode", Convert.ToString(obj.Code))
                        mSelCmd.Parameters.AddWithValue("@Slcd", obj.Slcd)
                        Dr = mSelCmd.ExecuteReader()
                        Dim mCmd As SqlCommand = Nothing
                        ' Only a matching Acm row yields a command, and the AcmExtra row is
                        ' addressed by that Acm row's local code; an unmatched account commits an
                        ' empty transaction.
                        If Dr.HasRows Then
                            Dr.Read()
                            mStrsql = "update AcmExtra set Cnsettlement = @Cnsettlement,NarcoLicence=@NarcoLicence,ShortExpMonth=@ShortExpMonth,CustCat=@CustCat" _
                            & ",MICRCode=@MICRCode,BankChg=@BankChg, PIN = @PIN" _
                            & ", ReOrderDays = @ReOrderDays,GSTtype=@GSTtype" _
                            & " where code = @Code"
                            mCmd = New SqlCommand(mStrsql, db, mLocTrans)
                            mCmd.Parameters.AddWithValue("@Cnsettlement", obj.Cnsettlement)
                            mCmd.Parameters.AddWithValue("@NarcoLicence", obj.NarcoLicence)
                            mCmd.Parameters.AddWithValue("@ShortExpMonth", obj.ShortExpMonth)
                            mCmd.Parameters.AddWithValue("@CustCat", mCustcat)
                            mCmd.Parameters.AddWithValue("@MICRCode", obj.MICRCode)
                            mCmd.Parameters.AddWithValue("@BankChg", obj.BankChg)
                            mCmd.Parameters.AddWithValue("@PIN", obj.PIN)
                            mCmd.Parameters.AddWithValue("@ReOrderDays", obj.ReOrderDays)
                            mCmd.Parameters.AddWithValue("@GSTtype", obj.GSTType)
                            ' The code value is read from the reader before it is closed.
                            mCmd.Parameters.AddWithValue("@Code", Dr("code"))
                        End If
                        ' Closed before the update runs, for the same one-open-reader rule as in
                        ' the group sync.
                        Dr.Close()

                        If mCmd IsNot Nothing Then
                            mCmd.ExecuteNonQuery()
                        End If
                        mLocTrans.Commit()
                    Catch ex As Exception
                        ' No failure flag is kept here; a bad row is logged and the loop
                        ' continues.
                        If IsDBNull(mLocTrans) = False Then
                            If mLocTrans IsNot Nothing AndAlso mLocTrans.Connection IsNot Nothing Then mLocTrans.Rollback()
                            CreateTextFile("Errlog_WSAcmExtra_" + mStatusCode.ToString + ".txt", ex.Message)
                        End If
                    End Try
                    vTotcnt = vTotcnt + 1
                Next

            End If
        Catch ex As Exception
            CreateTextFile("Errlog_WSAcmExtra_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sends only the branch name; the response is ignored unless CheckStatusErr reports an error,
    ''' which is logged. Exceptions from the connectivity check are swallowed.
    ''' </summary>
    Private Sub Create_Unit()
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
        End Try
        Dim mJSONString As String = "{""lSuppName"":""" + gBranchName + """}"
        mStrResponse = methodRequest(mUrlCreateunit, mJSONString, "POST")

        If CheckStatusErr() = True Then
            CreateTextFile("Errlog_UnitMaster_" + mStatusCode.ToString + ".txt", mStrResponse)
        Else
        End If
    End Sub

    ''' <summary>
    ''' Sends qualifying SB, BT, PR and PE rows in batches of up to 1000; only when every batch is
    ''' accepted are the staged rows marked StndRecon = 'Y'.
    ''' </summary>
    Private Sub Recon_Send()
        Dim lTries As Integer
        Dim vBatchSize As Integer = 1000
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_STNDReconSend.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception

        End Try
        Dim vReccnt As Integer = gda.GetRecordsCount("Select count(*) from salepurchase1 with (nolock) where vtyp in ('SB','BT','PR','PE') and StndRecon = 'P' and StndUpDown = 'U'")
        ' The number of batches is rounded up: 2500 rows give 2.5, which CInt rounds to 2, and
        ' since 2 < 2.5 it becomes 3; 1500 rows round to 2 and stay 2.
        Dim v As Integer = vReccnt / vBatchSize
        If v < vReccnt / vBatchSize Then
            v += 1
        End If

        Try
            ' Removes any scratch table left by an earlier run; the error when it does not exist
            ' is swallowed.
            gda.InsertUpdateDeleteRecord("drop table zzTmpSTNDRecon_Send")
        Catch ex As Exception
        End Try

        ' The empty case exits after the drop, so no scratch table is left behind.
        If vReccnt = 0 Then
            Exit Sub
        End If

        Dim dt As New DataTable
        Dim LastSlNo As Integer
        Dim strResp, strJSON As String
        Try
            ' SELECT INTO snapshots the qualifying rows once, and the identity column added next
            ' numbers them for paging, so rows changing during the send do not shift the batches.
            gda.InsertUpdateDeleteRecord("select vdt,vtyp,vno,acno,amt,mTime into zzTmpSTNDRecon_Send from salepurchase1 with (nolock) where vtyp in ('SB','BT','PR','PE') and StndRecon = 'P' and StndUpDown = 'U'")
            gda.InsertUpdateDeleteRecord("alter table zzTmpSTNDRecon_Send add Recid integer identity")

            BackgroundWorker1.ReportProgress(v)
            ' Each batch takes the next Top 1000 rows with Recid above the last one sent; the
            ' inner join with acm omits rows without a matching account, and an empty batch is
            ' skipped.
            For i As Integer = 1 To v
                BackgroundWorker1.ReportProgress(CInt(100 / v * i))
                strJSON = ""
                strResp = ""
                dt.Rows.Clear()
                mStrsql = "select  Top " & vBatchSize & " '" & Replace(gBranchName, "'", "''") & "' as SuppName,'" & Replace(mBranchcode, "'", "''") _
                & "' as [SenderUnit],isnull(a.BranchCode,'') as [ReceiverUnit]  ,isnull(s.Vtyp,'') as [Vtype]" _
                & ",isnull(s.Vdt,'') as [Vdt],isnull(convert(nvarchar(10),s.Vno),'') as [Vno]" _
                & ",isnull(convert(nvarchar(10),s.Amt),'') as [Amt],  isnull(s.mTime,'') as [GenTime],Recid from zzTmpSTNDRecon_Send s inner join acm a on (s.Acno=a.code) where Recid >" & LastSlNo & " order by Recid "
                dt = gda.ExecuteDataTable(mStrsql)
                If dt.Rows.Count > 0 Then
                    ' The whole batch, Recid column included, is serialised as one JSON array of
                    ' row objects.
                    strJSON = JsonConvert.SerializeObject(dt)
                    ' Rows are ordered by Recid, so the last row holds the highest Recid sent; the
                    ' string is converted implicitly to Integer.
                    LastSlNo = dt.Rows(dt.Rows.Count - 1)("Recid").ToString
                    ' Repeats the same request, a second apart, while mStatusCode is 5 after the
                    ' call, up to five tries in all; a status 5 still there is an error.
                    lTries = 0
                    Do
                        If lTries > 0 Then Threading.Thread.Sleep(1000)
                        mStrResponse = methodRequest(mUrlSTNDRecon, strJSON, "POST")
                        lTries += 1
                    Loop While mStatusCode = 5 And lTries < 5
                    ' A failed batch ends the method before marking anything; the Finally still
                    ' drops the scratch table, so every staged row stays 'P' and is sent again
                    ' next run.
                    If CheckStatusErr() = True Then
                        CreateTextFile("Errlog_STNDReconSend_" + mStatusCode.ToString + ".txt", mStrResponse)
                        Exit Sub
                    End If
                End If
                dt.Dispose()
            Next

            Dim mLocTrans As SqlTransaction
            Try
                mLocTrans = db.BeginTransaction
                ' Sent rows are matched back to salepurchase1 on vdt, vno and vtyp.
                gda.InsertUpdateDeleteRecord("update s set s.StndRecon = 'Y' from salepurchase1 s inner join zzTmpSTNDRecon_Send t on (s.vdt=t.vdt and s.vno=t.vno and s.vtyp=t.vtyp) where s.StndRecon = 'P' and StndUpDown = 'U'", mLocTrans)
                mLocTrans.Commit()
            Catch ex As Exception
                If IsDBNull(mLocTrans) = False Then
                    If mLocTrans IsNot Nothing AndAlso mLocTrans.Connection IsNot Nothing Then mLocTrans.Rollback()
                End If
            End Try
        Catch ex As Exception
            CreateTextFile("Errlog_STNDReconSend_End_" + mStatusCode.ToString + ".txt", ex.Message)
        Finally
            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpSTNDRecon_Send")
            Catch ex As Exception
            End Try
            dt.Dispose()
            dt = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sends each qualifying PB, BR, SR, BE and BC row separately and marks in salepurchase1 only
    ''' the rows the service answers with a Serials value other than "0".
    ''' </summary>
    Private Sub Recon_Receive()
        Dim lTries As Integer
        Dim dt As New DataTable
        Dim mLocTrans As SqlTransaction
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If CheckForInternetConnection() = False Then
                CreateTextFile("Errlog_STNDReconRcv.txt", "No Internet Connectivity !!!")
                Exit Sub
            End If
        Catch ex As Exception

        End Try
        Dim vReccnt As Integer = gda.GetRecordsCount("Select count(*) from salepurchase1 with (nolock) where vtyp in ('PB','BR','SR','BE','BC') and StndRecon = 'P' and Stndvno <> 0")
        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpSTNDRecon_Rcv")
        Catch ex As Exception
        End Try

        If vReccnt = 0 Then
            Exit Sub
        End If

        Try
            ' vno is staged as vno1 so the local number can key the scratch-table update, and
            ' Recon starts empty.
            gda.InsertUpdateDeleteRecord("select vdt,vtyp,vno as vno1,StndVno,Pbillno,acno,amt,mTime,'' as Recon into zzTmpSTNDRecon_Rcv from salepurchase1 with (nolock) where vtyp in ('PB','BR','SR','BE','BC') and StndRecon = 'P' and Stndvno <> 0")
            ' The Vno sent to the service is StndVno; the local number travels along as the Vno1
            ' column.
            mStrsql = "select '" & Replace(gBranchName, "'", "''") & "' as SuppName,'" & Replace(mBranchcode, "'", "''") & "' as [SenderUnit],isnull(a.BranchCode,'') as [ReceiverUnit] " _
            & " ,isnull(s.Vtyp,'') as [Vtype],isnull(s.Vdt,'') as [Vdt],isnull(convert(nvarchar(10),s.StndVno),'') as [Vno]" _
            & ",isnull(convert(nvarchar(10),s.Amt),'') as [Amt],  isnull(s.mTime,'') as [RecdTime],Vno1 from zzTmpSTNDRecon_Rcv s inner join acm a on (s.Acno=a.code) order by s.StndVno "
            dt = gda.ExecuteDataTable(mStrsql)
            BackgroundWorker1.ReportProgress(dt.Rows.Count)
            For i As Integer = 1 To dt.Rows.Count
                BackgroundWorker1.ReportProgress(CInt(100 / dt.Rows.Count * i))
                Dim strJSON, vVdt, vType As String, mResJson As JObject, mVno1 As Integer

                ' Builds one JSON object from row i-1, then sends it wrapped in brackets as a
                ' one-element array.
                strJSON = New JObject(dt.Columns.Cast(Of DataColumn).Select(Function(c) New JProperty(c.ColumnName, dt.Rows(i - 1)(c.ColumnName)))).ToString(Formatting.None)
                mVno1 = dt.Rows(i - 1)("Vno1")
                vType = dt.Rows(i - 1)("Vtype")
                ' The date is formatted as text to be spliced into the scratch-table update.
                vVdt = Format(dt.Rows(i - 1)("Vdt"), "dd-MMM-yyyy")

                lTries = 0
                Do
                    If lTries > 0 Then Threading.Thread.Sleep(1000)
                    mStrResponse = methodRequest(mUrlSTNDRecon, "[" & strJSON & "]", "POST")
                    lTries += 1
                Loop While mStatusCode = 5 And lTries < 5
                ' A failed row is logged together with its JSON and skipped; the remaining rows
                ' are still sent.
                If CheckStatusErr() = True Then
                    CreateTextFile("Errlog_STNDReconRcv_" + mStatusCode.ToString + ".txt", mStrResponse + vbCrLf + strJSON)
                    Continue For
                End If
                mResJson = JObject.Parse(mStrResponse)
                If Not mResJson Is Nothing And mResJson("Serials").ToString <> "0" Then
                    ' The scratch row is found by vno1, vtyp and vdt, with quotes doubled because
                    ' the values are spliced in.
                    gda.InsertUpdateDeleteRecord("update zzTmpSTNDRecon_Rcv set Recon = 'Y' where vno1=" & mVno1 & " and vtyp='" & Replace(vType, "'", "''") & "' and vdt='" & Replace(vVdt, "'", "''") & "'")
                End If
            Next
            dt.Dispose()
            Try
                mLocTrans = db.BeginTransaction
                ' Only scratch rows marked 'Y' flip salepurchase1, matched on vdt, StndVno and
                ' vtyp.
                gda.InsertUpdateDeleteRecord("update s set s.StndRecon = 'Y' from salepurchase1 s inner join zzTmpSTNDRecon_Rcv t on (s.vdt=t.vdt and s.StndVno=t.StndVno and s.vtyp=t.vtyp) where s.StndRecon = 'P' and t.Recon = 'Y'", mLocTrans)
                mLocTrans.Commit()
            Catch ex As Exception
                If IsDBNull(mLocTrans) = False Then
                    If mLocTrans IsNot Nothing AndAlso mLocTrans.Connection IsNot Nothing Then mLocTrans.Rollback()
                End If
            End Try
        Catch ex As Exception
            CreateTextFile("Errlog_STNDReconRcv_End_" + mStatusCode.ToString + ".txt", ex.Message)
        Finally
            Try
                gda.InsertUpdateDeleteRecord("drop table zzTmpSTNDRecon_Rcv")
            Catch ex As Exception
            End Try
            dt.Dispose()
            dt = Nothing
        End Try
    End Sub

End Class
