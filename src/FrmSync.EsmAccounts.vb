' Pulls account, account-extra and group master records from a remote ESM service as JSON and
' upserts them into the local acm, AcmExtra and groupmst tables. Each routine posts gESMCode and a
' last-sync date, parses the named result array from the response, and writes each record in its
' own transaction, logging failures to text files named with mStatusCode. Accounts and groups keep
' their last-sync dates in modulename rows, which move to today only when no record failed.
' ESM_GetAcmExtra sends the date in mLastESMAcmSyncDt, which only ESM_GetAcm sets, and finds
' accounts through AcmExtra rows that ESM_GetAcm inserts, so ESM_GetAcm must run first. The
' form-level fields mStrResponse, mjobj and mjArr carry the response between steps and are shared
' by these routines.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Turns a JSON field into an unquoted SQL literal for numeric columns. Text that IsNumeric
    ''' accepts is spliced in unchanged, and anything else becomes NULL; for example "12.5" gives
    ''' 12.5, while a DBNull field (whose ToString is empty) or "abc" gives NULL. A Nothing argument
    ''' raises an exception at ToString, before the check.
    ''' </summary>
    Private Function SqlNumber(ByVal value As Object) As String
        Dim text As String = value.ToString
        If IsNumeric(text) Then Return text
        Return "NULL"
    End Function

    Private Sub ESM_GetAcm()
        Dim lFailed As Boolean
        Dim dt As New DataTable()
        Dim tran As SqlTransaction
        Dim i, vcnt As Integer
        Dim ncode As Integer
        Dim rdr As SqlClient.SqlDataReader
        vcnt = 0
        i = 0
        Application.DoEvents()
        ' The timer interval is reset to mInterval on every run, whether or not the sync goes
        ' ahead.
        TimerAPI.Interval = mInterval
        Try
            ' A false result ends the run quietly, but an exception from the check is only logged
            ' and the request below still goes ahead.
            If Not CheckForInternetConnection() Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_ESMAcm_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try
        Try
            rdr = gda.GetRecords("select Dt1 from modulename where mCaption='ESMLastSyncDtAcm'")
            Dim vLastSyncDt As Date
            If rdr.HasRows Then
                rdr.Read()
                ' The stored value is formatted as day-month-year text and converted back to a
                ' Date, so any time part is dropped. mLastESMAcmSyncDt keeps this old date even
                ' after the table row is moved to today below, so ESM_GetAcmExtra later asks for
                ' the same window.
                vLastSyncDt = Format(rdr("Dt1"), "dd-MMM-yyyy")
                mLastESMAcmSyncDt = Format(rdr("Dt1"), "dd-MMM-yyyy")
            Else
                ' With no saved row, the first run asks for everything changed since this fixed
                ' start date.
                vLastSyncDt = "01-Apr-2016"
                mLastESMAcmSyncDt = "01-Apr-2016"
            End If
            rdr.Close()
            ' The request body is built by concatenation, for example
            ' {"lSuppName":"<gESMCode>","lDate":"05-Jan-2024"}.
            Dim mjsonStr As String = "{""lSuppName"":""" & gESMCode & """,""lDate"":""" & Format(vLastSyncDt, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlESMGetAcm, mjsonStr, "POST")
            ' On a status error the raw response body is logged and nothing is parsed or written,
            ' so the saved date stays put.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_ESMAcm_" + mStatusCode.ToString + ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("ESM_getacmResult")
            ' Records are written only for a non-empty array with a 2xx status. An empty array
            ' leaves both the tables and the saved date untouched.
            If mStrResponse IsNot Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                ' The raw text and parsed object are no longer needed once the array is held in
                ' mjArr, so they are cleared before the loop.
                mStrResponse = ""
                mjobj = Nothing
                ' The first report passes the record count itself rather than a percentage.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For i = 0 To mjArr.Count - 1
                    dt.Dispose()
                    ' Wrapping one element in brackets gives the deserializer a one-element array,
                    ' so the table holds a single row whose column types come from this record
                    ' alone.
                    dt = JsonConvert.DeserializeObject(Of DataTable)("[" + mjArr(i).ToString + "]")
                    Dim row As DataRow = dt.Rows(0)
                    ' Percent done before this record. With 8 records and i = 3, 100 / 8 * 3 =
                    ' 37.5, which the Integer parameter rounds to 38.
                    BackgroundWorker1.ReportProgress(100 / mjArr.Count * i)
                    Try
                        If db.State = ConnectionState.Closed Then Connect()
                        ' One transaction per record means a failure rolls back only that account,
                        ' and the loop carries on with the next one.
                        tran = db.BeginTransaction
                        ' An existing account is matched on the pair Altercode and Slcd, not on
                        ' the server's code.
                        rdr = gda.GetRecords("select * from acm with (nolock) where altercode='" & SqlText(row("Altercode")) & "' and slcd='" & SqlText(row("Slcd")) & "'", tran)
                        If rdr.HasRows Then
                            rdr.Read()
                            ' The local code of the matched row is kept and added to the update's
                            ' where clause.
                            ncode = rdr!code
                            ' Overwrites every synced column and clears SyncTag. GroupCode,
                            ' CrLimit, InvFormat and Dis go through SqlNumber unquoted, and all
                            ' other values are quoted.
                            mStrsql = "update Acm set Name='" & SqlText(row("Name")) & "',TrimName='" & SqlText(row("TrimName")) & "'," & _
                            "Slcd='" & SqlText(row("SLCD")) & "',GroupCode=" & SqlNumber(row("GroupCode")) & ",Type='" & SqlText(row("Type")) & "'," & _
                            "Status='" & SqlText(row("Status")) & "' ,Address='" & SqlText(row("Address")) & "'," & _
                            "Address1='" & SqlText(row("Address1")) & "',Address2='" & SqlText(row("Address2")) & "',Telephone='" & SqlText(row("Telephone")) & "'," & _
                            "Telephone1='" & SqlText(row("Telephone1")) & "',Email='" & SqlText(row("Email")) & "',Add_Tsr='" & SqlText(row("Add_Tsr")) & "',DLNO='" & SqlText(row("DLNO")) & "'," & _
                            "DLNO1='" & SqlText(row("DLNO1")) & "',LSTNO='" & SqlText(row("LSTNO")) & "',TIN='" & SqlText(row("TIN")) & "',Aday='" & SqlText(row("Aday")) & "'," & _
                            "Bday='" & SqlText(row("Bday")) & "',Wr='" & SqlText(row("Wr")) & "',DisOnexcise='" & SqlText(row("DisOnexcise")) & "',Bank='" & SqlText(row("Bank")) & "',Branch='" & SqlText(row("Branch")) & "'," & _
                            "ContactPerson1='" & SqlText(row("ContactPerson1")) & "',ContactPerson2='" & SqlText(row("ContactPerson2")) & "',Contact1Mobile='" & SqlText(row("Contact1Mobile")) & "',Contact2Mobile='" & SqlText(row("Contact2Mobile")) & "'," & _
                            "PAN='" & SqlText(row("PAN")) & "',CrLimit=" & SqlNumber(row("CrLimit")) & ",Schemetype='" & SqlText(row("Schemetype")) & "',Flag='" & SqlText(row("Flag")) & "'," & _
                            "TaxRetInv='" & SqlText(row("TaxRetInv")) & "',VatOnBrExp='" & SqlText(row("VatOnBrExp")) & "',ScmDec='" & SqlText(row("ScmDec")) & "',DisAfterHScm='" & SqlText(row("DisAfterHScm")) & "'," & _
                            "VisitDays='" & SqlText(row("VisitDays")) & "',BeRateOn='" & SqlText(row("BeRateOn")) & "',Stocktrf='" & SqlText(row("Stocktrf")) & "',SalePur='" & SqlText(row("SalePur")) & "'," & _
                            "InvFormat=" & SqlNumber(row("InvFormat")) & ",ScmAfterDis='" & SqlText(row("ScmAfterDis")) & "',SaleBrExpMsg='" & SqlText(row("SaleBrExpMsg")) & "',MaxLimitOn='" & SqlText(row("MaxLimitOn")) & "'," & _
                            "Dori='" & SqlText(row("Dori")) & "',Wrtype='" & SqlText(row("Wrtype")) & "',Lorc='" & SqlText(row("Lorc")) & "',Dis=" & SqlNumber(row("Dis")) & ",Discharge='" & SqlText(row("Discharge")) & "',SRRepl='" & SqlText(row("SRRepl")) & "'," & _
                            "AbrvName='" & SqlText(row("AbrvName")) & "',IFSC='" & SqlText(row("IFSC")) & "',StateCode='" & SqlText(row("StateCode")) & "',UserID='" & SqlText(row("UserId")) & "',SyncTag=''," & _
                            "TrfAc='" & SqlText(row("TrfAc")) & "',OneMgCode='" & SqlText(row("OneMgCode")) & "'where altercode = '" & SqlText(row("Altercode")) & "' and slcd='" & SqlText(row("SLCD")) & "' and code=" & ncode
                            ' The reader is closed before the update runs under the same
                            ' transaction.
                            rdr.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, tran)
                        Else
                            ' New accounts get local codes numbered from 1001: an empty table
                            ' yields isnull(NULL,1000)+1 = 1001, and a table whose highest code is
                            ' 1500 yields 1501.
                            Dim lcode As Long = gda.GetRecordsCount("select isnull(max(code),1000) + 1 from acm", tran)
                            ' Keeps new codes at 1001 or above when existing codes are all low; a
                            ' highest code of 250 would give 251, which is raised to 1001.
                            If lcode < 1000 Then lcode = 1001
                            ' The insert fills the same columns as the update, plus the new local
                            ' code and Wholesale fixed to 'N'.
                            mStrsql = "Insert into acm(Code,Altercode,Name,TrimName,Slcd,GroupCode,Type,Status " & _
                            ",Address,Address1,Address2,Telephone,Telephone1,Email,Add_Tsr,DLNO,DLNO1,LSTNO,TIN,Aday,Bday,Wr,DisOnexcise,Bank,Branch" & _
                            ",ContactPerson1,ContactPerson2,Contact1Mobile,Contact2Mobile,PAN,CrLimit,Schemetype,Flag,TaxRetInv,VatOnBrExp,ScmDec,DisAfterHScm" & _
                            ",VisitDays,BeRateOn,Stocktrf,SalePur,InvFormat,ScmAfterDis,SaleBrExpMsg,MaxLimitOn,Dori,Wrtype,Lorc,Dis,Discharge,SRRepl" & _
                            ",AbrvName,IFSC,StateCode,UserID,Wholesale,TrfAc,OneMgCode)values( " & lcode & _
                            ",'" & SqlText(row("Altercode")) & "','" & SqlText(row("Name")) & "','" & SqlText(row("TrimName")) & "','" & SqlText(row("SLCD")) & "'," & SqlNumber(row("GroupCode")) & _
                            ",'" & SqlText(row("Type")) & "','" & SqlText(row("Status")) & "','" & SqlText(row("Address")) & "','" & SqlText(row("Address1")) & "','" & SqlText(row("Address2")) & _
                            "','" & SqlText(row("Telephone")) & "','" & SqlText(row("Telephone1")) & "','" & SqlText(row("Email")) & "','" & SqlText(row("Add_Tsr")) & "','" & SqlText(row("DLNO")) & _
                            "','" & SqlText(row("DLNO1")) & "','" & SqlText(row("LSTNO")) & "','" & SqlText(row("TIN")) & "','" & SqlText(row("Aday")) & "','" & SqlText(row("Bday")) & _
                            "','" & SqlText(row("Wr")) & "','" & SqlText(row("DisOnexcise")) & "','" & SqlText(row("Bank")) & "','" & SqlText(row("Branch")) & _
                            "','" & SqlText(row("ContactPerson1")) & "','" & SqlText(row("ContactPerson2")) & "','" & SqlText(row("Contact1Mobile")) & "','" & SqlText(row("Contact2Mobile")) & _
                            "','" & SqlText(row("PAN")) & "'," & SqlNumber(row("CrLimit")) & ",'" & SqlText(row("Schemetype")) & "','" & SqlText(row("Flag")) & "','" & SqlText(row("TaxRetInv")) & _
                            "','" & SqlText(row("VatOnBrExp")) & "','" & SqlText(row("ScmDec")) & "','" & SqlText(row("DisAfterHScm")) & _
                            "','" & SqlText(row("VisitDays")) & "','" & SqlText(row("BeRateOn")) & "','" & SqlText(row("Stocktrf")) & "','" & SqlText(row("SalePur")) & "'," & SqlNumber(row("InvFormat")) & _
                            ",'" & SqlText(row("ScmAfterDis")) & "','" & SqlText(row("SaleBrExpMsg")) & "','" & SqlText(row("MaxLimitOn")) & "','" & SqlText(row("Dori")) & "','" & SqlText(row("Wrtype")) & _
                            "','" & SqlText(row("Lorc")) & "'," & SqlNumber(row("Dis")) & ",'" & SqlText(row("Discharge")) & "','" & SqlText(row("SRRepl")) & "','" & SqlText(row("AbrvName")) & _
                            "','" & SqlText(row("IFSC")) & "','" & SqlText(row("StateCode")) & "','" & SqlText(row("UserId")) & "','N','" & SqlText(row("TrfAc")) & "','" & SqlText(row("OneMgCode")) & "')"
                            rdr.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, tran)
                            ' Links the new local code to the server's Code for this Slcd.
                            ' ESM_GetAcmExtra uses this row to find the account, and only new
                            ' accounts get one here.
                            gda.InsertUpdateDeleteRecord("insert into acmextra (code,slcd,CentralCode) values (" & lcode _
                                     & ",'" & SqlText(row("SLCD")) & "','" & SqlText(row("Code")) & "')", tran)
                        End If
                        tran.Commit()
                    Catch ex As Exception
                        ' Any one failed record stops the saved sync date from advancing, so the
                        ' next run asks for the same window again.
                        lFailed = True
                        If rdr IsNot Nothing Then rdr.Close()
                        If IsDBNull(tran) = False Then
                            ' Rollback runs only while the transaction still has a connection. An
                            ' ended transaction reports Nothing there, so this avoids a second
                            ' exception.
                            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                            CreateTextFile("Errlog_ESMAcm_" + mStatusCode.ToString + ".txt", ex.Message)
                        End If
                    End Try
                Next i
                ' The date is replaced only after the loop ends, and only when no single record
                ' failed. Delete then insert leaves one row for this caption.
                If Not lFailed Then
                    ' The delete and insert run without the loop's transactions.
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='ESMLastSyncDtAcm'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('ESMLastSyncDtAcm','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            ' Errors outside a record's own try block, such as reading the saved date, parsing, or
            ' saving the new date, end the run and are logged here.
            CreateTextFile("Errlog_ESMAcm_" + mStatusCode.ToString + ".txt", ex.Message)
        Finally
            ' The shared response fields are cleared on every path out of the try, including the
            ' early Exit Sub.
            mStrResponse = ""
            mjobj = Nothing
            mjArr = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Applies the AppDt, Aadhar and GSTtype fields to accounts that already have an AcmExtra link.
    ''' It uses the date ESM_GetAcm left in mLastESMAcmSyncDt, and it neither reads nor saves a sync
    ''' date of its own.
    ''' </summary>
    Private Sub ESM_GetAcmExtra()
        Dim vcnt, i As Integer
        Dim dt As New DataTable()
        Dim tran As SqlTransaction
        Dim rdr As SqlClient.SqlDataReader
        vcnt = 0
        i = 0
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If Not CheckForInternetConnection() Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_ESMAcmExtra_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try
        Try
            ' If ESM_GetAcm has not run earlier in this session, mLastESMAcmSyncDt holds whatever
            ' value it had before.
            Dim mjsonStr As String = "{""lSuppName"":""" & gESMCode & """,""lDate"":""" & Format(mLastESMAcmSyncDt, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlESMGetAcmExtra, mjsonStr, "POST")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_ESMAcmExtra_" + mStatusCode.ToString + ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("ESM_getacmextraResult")
            ' Here the whole array is deserialized at once, so column types are inferred across
            ' all records rather than one at a time.
            dt = JsonConvert.DeserializeObject(Of DataTable)(mjobj.GetValue("ESM_getacmextraResult").ToString)
            If mStrResponse IsNot Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For Each row As DataRow In dt.Rows
                    ' i counts records already handled and rises even when a record fails, so
                    ' progress still moves on.
                    BackgroundWorker1.ReportProgress(100 / mjArr.Count * i)
                    Try
                        If db.State = ConnectionState.Closed Then Connect()
                        tran = db.BeginTransaction
                        ' The local account is found by CentralCode and slcd in AcmExtra, where
                        ' ESM_GetAcm stores it. With no match, nothing is written for that record.
                        rdr = gda.GetRecords("select * from AcmExtra with (nolock) where CentralCode='" & SqlText(row("Code")) & "' and slcd='" & SqlText(row("Slcd")) & "'", tran)
                        mStrsql = ""
                        If rdr.HasRows Then
                            rdr.Read()
                            ' The where clause uses the local code read from AcmExtra, not the
                            ' server's Code.
                            mStrsql = "update AcmExtra set AppDt = '" & SqlText(row("AppDt")) & "',Aadhar='" & SqlText(row("Aadhar")) & "',GSTtype='" & SqlText(row("GSTType")) & "'" + _
                                      " where code = " & rdr("code")
                        End If
                        ' The reader is closed on both branches before any write.
                        rdr.Close()
                        ' With no match the transaction is still committed, just with nothing
                        ' written.
                        If mStrsql <> "" Then gda.InsertUpdateDeleteRecord(mStrsql, tran)
                        tran.Commit()
                    Catch ex As Exception
                        If rdr IsNot Nothing Then rdr.Close()
                        If IsDBNull(tran) = False Then
                            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                            CreateTextFile("Errlog_ESMAcmExtra_" + mStatusCode.ToString + ".txt", ex.Message)
                        End If
                    End Try
                    ' No failure flag is kept here, so a failed record has no effect beyond its
                    ' own log entry.
                    i += 1
                Next
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_ESMAcmExtra_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Mirrors the account sync for group masters, but groups keep the server's Code as their local
    ''' key and are looked up by it directly.
    ''' </summary>
    Private Sub ESM_GetGroupMst()
        Dim lFailed As Boolean
        Dim dt As New DataTable()
        Dim tran As SqlTransaction
        Dim rdr As SqlClient.SqlDataReader
        Dim i As Integer
        i = 0
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If Not CheckForInternetConnection() Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_ESMGrpMst_" + mStatusCode.ToString + ".txt", ex.Message)
        End Try
        Try
            rdr = gda.GetRecords("select Dt1 from modulename where mCaption='ESMLastSyncDtGrpMst'")
            Dim vLastSyncDt As Date
            If rdr.HasRows Then
                rdr.Read()
                vLastSyncDt = Format(rdr("Dt1"), "dd-MMM-yyyy")
            Else
                ' Same fallback start date as accounts, under its own caption ESMLastSyncDtGrpMst.
                vLastSyncDt = "01-Apr-2016"
            End If
            rdr.Close()
            Dim mjsonStr As String = "{""lSuppName"":""" & gESMCode & """,""lDate"":""" & Format(vLastSyncDt, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlESMGetGroupMst, mjsonStr, "POST")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_ESMGrpMst_" + mStatusCode.ToString + ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            dt = JsonConvert.DeserializeObject(Of DataTable)(mjobj.GetValue("ESM_getgroupmstResult").ToString)
            ' Writing starts only for a non-empty result and a 2xx status, as in the account sync.
            If mStrResponse IsNot Nothing And dt.Rows.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                BackgroundWorker1.ReportProgress(dt.Rows.Count)
                For Each row As DataRow In dt.Rows
                    BackgroundWorker1.ReportProgress(100 / dt.Rows.Count * i)
                    ' The lookup runs outside any transaction and outside the inner try, so a
                    ' failure here goes to the outer catch and abandons the remaining groups
                    ' without advancing the date.
                    rdr = gda.GetRecords("select * from groupmst with (nolock) where code=" & SqlNumber(row("Code")))
                    mStrsql = ""
                    If rdr.HasRows Then
                        rdr.Read()
                        ' The update keeps the matched row's code, overwrites Name, TrimName and
                        ' Under, and clears SyncTag.
                        mStrsql = "update groupmst set Name = '" & SqlText(row("Name")) & "',Trimname='" & SqlText(row("TrimName")) & "',Under=" & SqlNumber(row("Under")) & _
                                   ",SyncTag='' where code=" & rdr("Code").ToString
                    Else
                        ' New groups are inserted under the server's Code. A non-numeric Code or
                        ' Under becomes NULL.
                        mStrsql = "Insert into groupmst (Code,Name,TrimName,Under) values( " & SqlNumber(row("Code")) & _
                                 ",'" & SqlText(row("Name")) & "','" & SqlText(row("TrimName")) & "'," & SqlNumber(row("Under")) & ")"

                    End If
                    rdr.Close()
                    Try
                        If db.State = ConnectionState.Closed Then Connect()
                        ' The transaction wraps only this single write, since the statement was
                        ' already built from the lookup above.
                        tran = db.BeginTransaction
                        gda.InsertUpdateDeleteRecord(mStrsql, tran)
                        tran.Commit()
                    Catch ex As Exception
                        lFailed = True
                        If IsDBNull(tran) = False Then
                            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                            ' Write failures and outer errors are logged under Errlog_GrpMst_,
                            ' while connection and status errors use Errlog_ESMGrpMst_.
                            CreateTextFile("Errlog_GrpMst_" + mStatusCode.ToString + ".txt", ex.Message)
                        End If
                    End Try
                    i += 1
                Next row
                ' As with accounts, the stored date moves to today only after all groups have been
                ' tried and none failed.
                If Not lFailed Then
                    ' As with accounts, these statements run without a transaction, and the next
                    ' run sends today's date.
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='ESMLastSyncDtGrpMst'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('ESMLastSyncDtGrpMst','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_GrpMst_" + mStatusCode.ToString + ".txt", ex.Message)
        Finally
        End Try
    End Sub
End Class
