' Pulls master data from web services into each configured SQL Server database, on a background
' worker that the sync button starts. The worker visits the databases in gDbNameArray and reads
' settings rows from each one to choose which Get routines to call. Those routines share
' methodRequest, which leaves the HTTP status and body in the form fields mStatusCode and
' mStrResponse for the caller to check. GetFifo and GetCompList follow one pattern: read a
' last-sync date from ModuleName, post it with the branch name, apply each returned record in its
' own transaction, then move the date forward only if no record failed. Failures are written as
' text files under an ErrLog folder beside the executable.
Imports System.Net
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Text

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends reqString as a UTF-8 JSON body with the given verb (POST by default) and returns the
    ''' response body. The same results also land in the shared fields mStatusCode and mStrResponse,
    ''' and mResError is set on an HTTP error status, so callers read those fields right after the
    ''' call.
    ''' </summary>
    Public Function methodRequest(ByVal url As String, ByVal reqString As String, Optional ByVal lReqMethod As String = "POST") As String
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.Method = lReqMethod
        request.ContentType = "application/json"
        request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/43.0.2357.134 Safari/537.36"
        request.KeepAlive = True

        ' ContentLength must be the byte count, not the character count: "é" is one character but
        ' two UTF-8 bytes.
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(reqString)
        request.ContentLength = bytes.Length

        ' The body is written and its stream closed before GetResponse, which is the call that
        ' completes the request and waits for the reply.
        Using writeStream As IO.Stream = request.GetRequestStream()
            writeStream.Write(bytes, 0, bytes.Length)
        End Using

        If IsDBNull(request) Then Throw New ArgumentNullException("request")
        Try
            Using response As WebResponse = request.GetResponse()
                ' On success the status code and full body are stored before the response is
                ' disposed.
                mStatusCode = CType(response, HttpWebResponse).StatusCode
                Dim reader As New IO.StreamReader(response.GetResponseStream())
                Try
                    mStrResponse = reader.ReadToEnd()
                Catch exInner As Exception
                Finally
                    reader.Close()
                End Try
            End Using
        Catch ex As WebException
            ' A non-2xx reply arrives as a WebException whose Response still carries the status
            ' and body. The error body is therefore returned like a success body, and callers tell
            ' the two apart through mStatusCode.
            mStatusCode = CType(ex.Response, HttpWebResponse).StatusCode
            mResError = True
            Dim reader As New IO.StreamReader(ex.Response.GetResponseStream)
            Try
                mStrResponse = reader.ReadToEnd()
            Catch exInner As Exception

            Finally
                reader.Close()
            End Try
        Catch ex As Exception

        End Try
        ' If no body could be read, mStrResponse still holds the value from the previous call.
        Return mStrResponse
    End Function

    Private Sub btnSync_Click(sender As Object, e As EventArgs) Handles btnSync.Click
        ' A click during a run does nothing; no second run is queued.
        If BackgroundWorker1.IsBusy = False Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim cntr As Integer
        Dim dr1 As SqlDataReader
        Dim lSyncName, pType, lOutBransync, lWebSync, lESMSyncSettings As String
        lESMSyncSettings = ""
        lWebSync = ""
        pType = ""
        lOutBransync = ""
        lSyncName = ""
        cntr = 0
        Dim lOutBranch As Boolean
        Dim lESMGrp As Boolean
        lOutBranch = False
        lESMGrp = False
        ' TimerAPI stays disabled for this run. The Get routines below set its Interval to
        ' mInterval.
        TimerAPI.Enabled = False
        Try
            ' Each run starts from the first database; the Finally below closed the last one.
            gDBaseName = gDbNameArray(1)
            ' The first entry is only counted and never synced. With entries (x, A, B), pass 2
            ' works on gDbNameArray(1) = A, set above, and pass 3 closes db and switches
            ' gDBaseName to B.
            For Each pDbName As String In gDbNameArray
                If cntr = 0 Then
                    cntr = cntr + 1
                Else
                    cntr = cntr + 1
                    ' cntr > 2 keeps the second entry on the database chosen before the loop. From
                    ' the third entry on, the open connection is closed before gDBaseName changes.
                    If db.State = ConnectionState.Open And cntr > 2 Then
                        db.Close()
                        gDBaseName = pDbName
                    End If
                    ' Each database's pass starts from its own values, so none carries into
                    ' the next when that database lacks the row.
                    lESMSyncSettings = ""
                    lWebSync = ""
                    pType = ""
                    lOutBransync = ""
                    lSyncName = ""
                    lOutBranch = False
                    lESMGrp = False
                    mBranchcode = ""
                    dr1 = gda.GetRecords("select * from TPSettings where TPName = 'WEBSYNC'")
                    If dr1.HasRows Then
                        dr1.Read()
                        ' lWebSync is later searched for the tokens "#BGL" and "#BSL" to
                        ' decide the optional WS pulls.
                        lWebSync = dr1.Item("WebSync")
                    End If
                    dr1.Close()
                    ' A CENTRALSALEUNIT row marks the database as part of the ESM group and
                    ' supplies the branch code from Str1.
                    dr1 = gda.GetRecords("select * from ModuleName where mcaption = 'CENTRALSALEUNIT'")
                    If dr1.HasRows Then
                        dr1.Read()
                        lESMGrp = True
                        mBranchcode = dr1.Item("Str1")
                    End If
                    dr1.Close()

                    dr1 = gda.GetRecords("select * from control")
                    If dr1.HasRows Then
                        dr1.Read()
                        lSyncName = dr1.Item("SyncNameHO")
                        pType = dr1.Item("Ptype")
                        ' A null AdminPanelCode becomes 0. That fails the > 10 test below, so the
                        ' ESM pulls are skipped.
                        gAdminPanelCode = IIf(IsDBNull(dr1.Item("AdminPanelCode")), 0, dr1.Item("AdminPanelCode"))
                        ' A code taken from CENTRALSALEUNIT is kept. The control table only
                        ' fills it when it is still empty, and never for RET.
                        If mBranchcode = "" And pType <> "RET" Then mBranchcode = dr1.Item("branchcode")
                    End If
                    dr1.Close()

                    ' For DS units the wr value of the BT ledger decides. "M" logs an error and
                    ' ends the whole run, including any later databases; the Finally block still
                    ' closes db.
                    If pType = "DS" Then
                        dr1 = gda.GetRecords("select wr from ldgr where type = 'BT'")
                        If dr1.HasRows Then

                            dr1.Read()
                            lOutBransync = dr1.Item("wr")
                        End If
                        dr1.Close()
                        If lOutBransync = "M" Then
                            CreateTextFile("Errlog_InvalidUnit.txt", "Not allowed in Main Unit")
                            Exit Sub
                        End If
                    Else
                        ' For other unit types, str1 of ESWEBITEMSYNC is the flag tested against
                        ' "U" below. The mere presence of a STNDUPLOADDOWNLOAD row enables the
                        ' internal IO and recon routines.
                        dr1 = gda.GetRecords("select str1 from modulename where mcaption = 'ESWEBITEMSYNC'")
                        If dr1.HasRows Then
                            dr1.Read()
                            lOutBransync = dr1.Item("str1")
                        End If
                        dr1.Close()
                        dr1 = gda.GetRecords("select * from ModuleName where mcaption = 'STNDUPLOADDOWNLOAD'")
                        If dr1.HasRows Then
                            dr1.Read()
                            lOutBranch = True
                        End If
                        dr1.Close()
                    End If
                    ' An ESM code is checked against ESMEMBER without regard to case. If there is
                    ' no ESMEMBER row, no check is made and the pulls depend on gAdminPanelCode
                    ' alone.
                    If gESMCode <> "" Then
                        dr1 = gda.GetRecords("select isnull(mValue,'') as [mValue] from ModuleName where mCaption = 'ESMEMBER'")
                        If dr1.HasRows Then
                            dr1.Read()
                            lESMSyncSettings = dr1.Item("mValue").ToString.ToUpper
                            If gESMCode.ToUpper <> lESMSyncSettings Then
                                CreateTextFile("Errlog_InvalidESMName.txt", dr1.Item("mValue").ToString + " " + gESMCode)
                                ' Clearing gESMCode makes the ESM block skip for every later
                                ' database in this run as well.
                                gESMCode = ""
                                dr1.Close()
                                GoTo SkipESMSync
                            End If
                        End If
                        dr1.Close()
                        If gAdminPanelCode > 10 Then
                            ESM_GetAcm()
                            ESM_GetAcmExtra()
                            ESM_GetGroupMst()
                            ESM_GetUsers()
                            ESM_GetSecurity()
                            ESM_GetSecurityLevel()
                        End If
                    End If
SkipESMSync:
                    ' With neither a branch name nor an ESM code there is nothing to sync, so the
                    ' form is closed and the run ends. This also happens right after an ESM
                    ' mismatch when gBranchName is empty.
                    If gBranchName = "" And gESMCode = "" Then
                        btnClose_Click(Nothing, Nothing)
                        Exit Sub
                    End If
                    ' The sync name is matched without regard to case. A mismatch logs both names
                    ' and moves on to the next database without pulling anything.
                    If lSyncName.ToUpper = gBranchName.ToUpper Then
                        If pType.ToUpper = "DS" Then
                            DS_GetCompany()
                            DS_GetMasters()
                            DS_GetItem()
                            DS_GetPartyRatesCompany()
                            DS_GetPartyRatesItem()
                        ElseIf gBranchName = "RenretorHO" Or gBranchName = "TorteNex" Or gBranchName = "DorreTra" Then
                            GetCompanyGrp()
                            GetCompany()
                            GetSalt()
                            GetMasters()
                            GetItem()
                            GetGroupMst()
                            GetAcm()
                            GetAcmExtra()
                            GetCompList()
                            GetFifo()
                        Else
                            ' WS and RET pulls run only when the flag is "U". Any other pType
                            ' pulls nothing in this block.
                            If lOutBransync = "U" Then
                                If pType.ToUpper = "WS" Then
                                    WS_GetCompanyGrp()
                                    WS_GetCompany()
                                    WS_GetHSN()
                                    WS_GetIC()
                                    WS_GetTransporter()
                                    WS_GetSalt()
                                    ' WS units reuse the RET item pull.
                                    RET_GetItem()
                                    If lWebSync.Contains("#BGL") Then
                                        WS_GetBalanceSheetGrp()
                                    End If
                                    If lWebSync.Contains("#BSL") Then
                                        WS_GetSL_GL()
                                        WS_GetAcmExtra()
                                    End If
                                ElseIf pType.ToUpper = "RET" Then
                                    RET_GetCompany()
                                    RET_GetMasters()
                                    RET_GetSalt()
                                    RET_GetItem()
                                End If
                            End If
                            ' The internal IO and recon routines run whatever the "U" flag says.
                            If lOutBranch Then
                                Internal_IO_Send()
                                Internal_IO_Receive()
                                Create_Unit()
                                Recon_Send()
                                Recon_Receive()
                                Recon_SendIO()
                                Recon_ReceiveIO()
                                ListOfItems()
                            End If
                        End If
                    Else
                        CreateTextFile("Errlog_InvalidSyncName.txt", lSyncName + " " + gBranchName)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Any exception not caught inside the routines ends the loop over the remaining
            ' databases. Only its message is kept.
            CreateTextFile("Errlog_InvalidDetails.txt", ex.Message)
        Finally
            ' This also runs on every Exit Sub path above, because they leave from inside the Try.
            If db.State = ConnectionState.Open Then db.Close()
        End Try
    End Sub

    Private Sub CreateTextFile(ByVal lFileName As String, ByVal lErrMessage As String)
        ' The ErrLog folder is created on first use.
        If (System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\ErrLog") = False) Then
            System.IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\ErrLog")
        End If
        ' WriteAllText replaces the file, so each name holds only its latest message. Two Fifo
        ' failures with status 500 leave a single Errlog_Fifo_500.txt containing the second
        ' message.
        File.WriteAllText(My.Application.Info.DirectoryPath & "\ErrLog\" & lFileName, lErrMessage)
    End Sub
    ''' <summary>
    ''' Requests FIFO scheme values changed since the stored date for this branch and writes them
    ''' onto matching Fifo rows. The date marker advances to today only when every record succeeded.
    ''' </summary>
    Private Sub GetFifo()
        Dim lFailed As Boolean
        Dim dr1 As SqlDataReader
        Dim mFifoDet As DataMember.FifoDet
        Dim lRecCount As Integer, cntr As Integer
        Dim mLastSyncDt As Date
        Dim mSqltransN As SqlTransaction

        cntr = 0
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            ' If the connection check itself throws, the error is logged and the pull still goes
            ' ahead.
            If Not (CheckForInternetConnection()) Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_Fifo_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try
        Try
            dr1 = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtFifo'")
            If dr1.HasRows Then
                dr1.Read()
                ' Formatting to a string and converting back to Date drops any time part of Dt1.
                mLastSyncDt = Format(dr1.Item("Dt1"), "dd-MMM-yyyy")
            Else
                ' Without a marker row a fixed starting date is sent, so the first run asks for
                ' everything since then.
                mLastSyncDt = CDate("01-Apr-2016")
            End If
            dr1.Close()
            ' This gives {"lSuppName":"<branch>","lDate":"<date>"}, with the date as dd-MMM-yyyy
            ' whatever the machine's date format.
            Dim lReqString As String = "{" & Chr(34) & "lSuppName" & Chr(34) & ":" & Chr(34) & gBranchName & Chr(34) & "," & Chr(34) & "lDate" & Chr(34) & ":" & Chr(34) & Format(mLastSyncDt, "dd-MMM-yyyy") & Chr(34) & "}"
            mStrResponse = methodRequest(mUrlBranchGetFifo, lReqString)
            ' When CheckStatusErr reports an error, the body is logged under the status code and
            ' the marker is left unchanged.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_Fifo_" + mStatusCode.ToString + ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("branchgetfifoResult")
            ' At least one record and a 2xx status are both needed. An empty array leaves the
            ' marker as it was.
            If mStrResponse IsNot Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For lRecCount = 0 To mjArr.Count - 1
                    ' With 4 records this reports 0, 25, 50 and 75, so the last record never
                    ' reports 100. With 3 records, 33.33 rounds to 33 and 66.67 to 67.
                    BackgroundWorker1.ReportProgress(100 / mjArr.Count * lRecCount)
                    mFifoDet.Itemc = CInt(mjobj("branchgetfifoResult")(lRecCount)("Itemc"))
                    mFifoDet.Batch = mjobj("branchgetfifoResult")(lRecCount)("Batch")
                    mFifoDet.Psrlno = CInt(mjobj("branchgetfifoResult")(lRecCount)("Psrlno"))
                    mFifoDet.Scm1 = CInt(mjobj("branchgetfifoResult")(lRecCount)("Scm1"))
                    mFifoDet.Scm2 = CInt(mjobj("branchgetfifoResult")(lRecCount)("Scm2"))
                    mFifoDet.Ascm1 = CInt(mjobj("branchgetfifoResult")(lRecCount)("Ascm1"))
                    mFifoDet.Ascm2 = CInt(mjobj("branchgetfifoResult")(lRecCount)("Ascm2"))
                    mFifoDet.Bscm1 = CInt(mjobj("branchgetfifoResult")(lRecCount)("Bscm1"))
                    mFifoDet.Bscm2 = CInt(mjobj("branchgetfifoResult")(lRecCount)("Bscm2"))
                    mFifoDet.Updated_at = CDate(mjobj("branchgetfifoResult")(lRecCount)("Updated_at"))
                    Try
                        ' The connection may be closed by now, for example after a database switch
                        ' in DoWork, so it is reopened before any write.
                        If db.State = ConnectionState.Closed Then
                            Connect()
                        End If
                        ' Each record gets its own transaction, so a failure rolls back only that
                        ' record and the loop continues with the next one.
                        mSqltransN = db.BeginTransaction
                        ' Only rows of that item and batch with a nonzero bqty are touched, and
                        ' their SYNCBqty is cleared. Quotes in the batch are doubled to fit the
                        ' literal.
                        mStrsql = "update Fifo set SYNCBqty = null,Scm1 = " & mFifoDet.Scm1 & ", Scm2 = " & mFifoDet.Scm2 & ",Ascm1 = " & mFifoDet.Ascm1 & ",Ascm2=" & mFifoDet.Ascm2 & ",Bscm1=" & mFifoDet.Bscm1 & ",Bscm2=" & mFifoDet.Bscm2 & " where itemc = " & mFifoDet.Itemc & " and batch='" & Replace(mFifoDet.Batch, "'", "''") & "' and bqty <> 0"
                        gda.InsertUpdateDeleteRecord(mStrsql, mSqltransN)
                        mSqltransN.Commit()
                    Catch ex As Exception
                        ' lFailed stays True for the rest of the loop, which blocks the marker
                        ' update below.
                        lFailed = True
                        If Not IsDBNull(mSqltransN) Then
                            ' After Commit a SqlTransaction's Connection is Nothing, so a
                            ' transaction left over from an earlier committed record is not rolled
                            ' back again. Rollback is also skipped when BeginTransaction never
                            ' ran.
                            If mSqltransN IsNot Nothing AndAlso mSqltransN.Connection IsNot Nothing Then mSqltransN.Rollback()
                            CreateTextFile("Errlog_Fifo_" + mStatusCode.ToString + ".txt", ex.Message)
                        End If
                    End Try
                Next
                ' The date marker is rewritten outside the record transactions and is set to today
                ' only when no record failed. It only changes when the service returned at least
                ' one record.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtFifo'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtFifo','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            ' This outer handler covers JSON parsing, field conversion outside the per-record Try,
            ' and the marker writes.
            CreateTextFile("Errlog_Fifo_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Requests company-list rows changed since the stored date for this branch, then updates or
    ''' inserts each one in complist. It advances its own ModuleName date marker only when every
    ''' record succeeded.
    ''' </summary>
    Private Sub GetCompList()
        Dim lFailed As Boolean
        Dim dr1 As SqlDataReader
        Dim mCompList As DataMember.CompList
        Dim lRecCount As Integer, cntr As Integer
        Dim mLastSyncDt As Date
        Dim mSqltransN As SqlTransaction

        cntr = 0
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If Not (CheckForInternetConnection()) Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_CompList_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try
        Try
            dr1 = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncCompList'")
            If dr1.HasRows Then
                dr1.Read()
                mLastSyncDt = Format(dr1.Item("Dt1"), "dd-MMM-yyyy")
            Else
                mLastSyncDt = CDate("01-Apr-2016")
            End If
            dr1.Close()
            ' The body has the same lSuppName and lDate shape as GetFifo's, with the date in
            ' dd-MMM-yyyy.
            Dim lReqString As String = "{" & Chr(34) & "lSuppName" & Chr(34) & ":" & Chr(34) & gBranchName & Chr(34) & "," & Chr(34) & "lDate" & Chr(34) & ":" & Chr(34) & Format(mLastSyncDt, "dd-MMM-yyyy") & Chr(34) & "}"
            mStrResponse = methodRequest(mUrlBranchCompList, lReqString)
            If CheckStatusErr() Then
                CreateTextFile("Errlog_CompList_" + mStatusCode.ToString + ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("branchgetcomplistResult")
            If mStrResponse IsNot Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For lRecCount = 0 To mjArr.Count - 1
                    ' Progress values follow the same arithmetic as GetFifo, so the last record
                    ' reports less than 100.
                    BackgroundWorker1.ReportProgress(100 / mjArr.Count * lRecCount)
                    mCompList.Acno = CInt(mjobj("branchgetcomplistResult")(lRecCount)("Acno"))
                    mCompList.Rating = mjobj("branchgetcomplistResult")(lRecCount)("Rating")
                    mCompList.CompCode = CInt(mjobj("branchgetcomplistResult")(lRecCount)("CompCode"))
                    mCompList.Dori = mjobj("branchgetcomplistResult")(lRecCount)("Dori")
                    mCompList.PO = mjobj("branchgetcomplistResult")(lRecCount)("PO")
                    mCompList.POTemp = mjobj("branchgetcomplistResult")(lRecCount)("POTemp")
                    mCompList.Altercode = mjobj("branchgetcomplistResult")(lRecCount)("Altercode")
                    mCompList.Updated_at = CDate(mjobj("branchgetcomplistResult")(lRecCount)("Updated_at"))
                    Try
                        If db.State = ConnectionState.Closed Then
                            Connect()
                        End If
                        Dim lAcno As Integer
                        mSqltransN = db.BeginTransaction
                        lAcno = 0
                        ' The account number comes from GetRecordsCount on the acm lookup by
                        ' Altercode, limited to slcd 'SL'. An empty Altercode keeps lAcno at 0.
                        If mCompList.Altercode <> "" Then
                            lAcno = gda.GetRecordsCount("select code from acm where altercode='" & Replace(mCompList.Altercode, "'", "''") & "' and slcd = 'SL'", mSqltransN)
                        End If
                        ' The existence check reads inside the record's transaction with nolock,
                        ' and matches on both acno and Compcode.
                        dr1 = gda.GetRecords("select * from complist with (nolock) where acno=" & lAcno & " and Compcode=" & mCompList.CompCode, mSqltransN)
                        ' Presence is tested on acno and Compcode, as the update narrows to both.
                        If dr1.HasRows Then
                            mStrsql = "update complist set Synctag = '',Rating='" & Replace(mCompList.Rating, "'", "''") & "',Dori='" & Replace(mCompList.Dori, "'", "''") & "',PO='" & Replace(mCompList.PO, "'", "''") & "',POTemp='" & Replace(mCompList.POTemp, "'", "''") & "' where acno=" & lAcno & " and Compcode=" & mCompList.CompCode
                            ' The reader is closed before the write runs, because a connection
                            ' without MARS cannot run another command while a reader is open on
                            ' it.
                            dr1.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, mSqltransN)
                        Else
                            ' New rows start with Synctag '', the same value the update branch
                            ' writes.
                            mStrsql = "Insert into complist (Acno,Rating,Compcode,Dori,PO,POTemp,Synctag)values( " & lAcno & ",'" & Replace(mCompList.Rating, "'", "''") & "'," & mCompList.CompCode & ",'" & Replace(mCompList.Dori, "'", "''") & "','" & Replace(mCompList.PO, "'", "''") & "','" & Replace(mCompList.POTemp, "'", "''") & "','')"
                            dr1.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, mSqltransN)
                        End If
                        mSqltransN.Commit()
                    Catch ex As Exception
                        lFailed = True
                        If Not IsDBNull(mSqltransN) Then
                            ' The rollback guard works the same way as in GetFifo.
                            If mSqltransN IsNot Nothing AndAlso mSqltransN.Connection IsNot Nothing Then mSqltransN.Rollback()
                            CreateTextFile("Errlog_CompList_" + mStatusCode.ToString + ".txt", ex.Message)
                        End If
                    End Try
                Next
                ' The same marker rule applies here: delete then insert today's date, outside the
                ' record transactions, when no record failed.
                If Not lFailed Then
                    ' The marker is replaced by a delete and then an insert, both outside the
                    ' record transactions.
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncCompList'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncCompList','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_CompList_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try
    End Sub

End Class
