' Pulls users, security codes and security-level rows from a remote service and mirrors them into
' local SQL tables. Each sync method reads its last sync date from ModuleName, posts the supplier
' code and that date as JSON, and turns the named result array into a DataTable. For each row it
' looks up the local key and builds an update or an insert, with every value passed through
' SqlText, then commits that statement in its own transaction. The methods share form-level fields
' (mStrResponse, mjobj, mStatusCode, mStrsql, db, BackgroundWorker1), so two of them running at
' once would overwrite each other's response and SQL text. The security-level sync also deletes
' rows whose user is missing locally, so it sees current users only if ESM_GetUsers has run first.
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices


Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    Public Delegate Sub ProgramStopDel(ByVal lMessage As String)
    Private Delegate Sub SwitchDelegate(ByVal [bool] As Boolean, ByVal lMessage As String)

    ''' <summary>
    ''' Makes a value fit inside a single-quoted SQL literal. Nothing becomes empty text, and each
    ''' quote is doubled, so O'Neil becomes O''Neil. A DBNull value also becomes empty text, because
    ''' its ToString is empty.
    ''' </summary>
    Private Function SqlText(ByVal lValue As Object) As String
        If lValue Is Nothing Then Return ""
        Return lValue.ToString.Replace("'", "''")
    End Function

#Region "Users"
    ''' <summary>
    ''' Fetches users changed since the last saved sync date, then inserts or updates each one by
    ''' UserName. If rows arrived and none failed, it stores today as the new sync date.
    ''' </summary>
    Private Sub ESM_GetUsers()
        ' Starts as False and is set when any row's statement fails. While it is True, the saved
        ' sync date is left unchanged, so the next run asks for the same date range again.
        Dim lFailed As Boolean
        Dim lTrans As SqlTransaction
        Dim ldt As DataTable
        Dim lRow As DataRow
        Dim myEnum As IEnumerator
        Dim lDt1 As DateTime
        Dim lDrI As SqlDataReader
        Dim MyCount As Integer
        Dim lData As String

        ldt = New DataTable
        MyCount = 0
        Application.DoEvents()
        ' Sets the polling timer back to the configured interval before this sync begins.
        TimerAPI.Interval = mInterval
        Try
            ' With no connection the method returns quietly. If the check itself throws, the error
            ' is logged and the sync still goes ahead.
            If Not (CheckForInternetConnection()) Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_ESMUsers_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
        Try
            ' ModuleName holds one row per sync kind, keyed by mCaption. Its Dt1 column is the
            ' date to send as lDate.
            lDrI = gda.GetRecords("select Dt1 from modulename where mCaption='ESMLastSyncDtUsers'")
            If lDrI.HasRows Then
                lDrI.Read()
                ' The date is formatted to text and then assigned back to a DateTime, so it goes
                ' through an implicit string-to-date conversion under the current culture.
                lDt1 = Format(lDrI.Item("Dt1"), "dd-MMM-yyyy")
            Else
                ' When no sync date has been saved yet, a fixed start date is used, so the first
                ' run asks for everything changed since then.
                lDt1 = "01-Apr-2016"
            End If
            lDrI.Close()
            ' The request body is built by concatenation, with lDt1 written as dd-MMM-yyyy
            ' whatever the machine's date format.
            lData = "{""lSuppName"":""" & gESMCode & """,""lDate"":""" & Format(lDt1, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlESMGetUsers, lData, "POST")
            ' When CheckStatusErr reports an error, the raw response text goes to a log file named
            ' after the status code, and nothing is parsed or written.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_ESMUsers_" & mStatusCode.ToString & ".txt", mStrResponse)
                Return
            End If
            mjobj = JObject.Parse(mStrResponse)
            ' The service wraps the rows in a property named ESM_getusersResult. Json.NET turns
            ' that array into a DataTable whose columns come from the JSON property names, and the
            ' lRow! lookups below rely on those names.
            ldt = JsonConvert.DeserializeObject(Of DataTable)(mjobj.GetValue("ESM_getusersResult").ToString())

            ' The And operators evaluate every operand. Rows are applied only when the table has
            ' at least one row and the status code is between 200 and 299.
            If Not (mStrResponse Is Nothing) And ldt.Rows.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                ' Sends the row count, not a percentage, as the first progress value.
                BackgroundWorker1.ReportProgress(ldt.Rows.Count)
                Try
                    myEnum = ldt.Rows.GetEnumerator()
                    While myEnum.MoveNext()
                        lRow = CType(myEnum.Current, DataRow)
                        ' Progress is the share of rows done before this one. With 3 rows it
                        ' reports 0, then CInt(33.3)=33, then CInt(66.7)=67, so 100 is never
                        ' reported inside the loop.
                        BackgroundWorker1.ReportProgress(CInt(100 / ldt.Rows.Count * MyCount))
                        ' UserName is the match key. One or more local rows with that name lead to
                        ' an update, and none leads to an insert.
                        lDrI = gda.GetRecords("select * from Users with (nolock) where UserName='" & SqlText(lRow!UserName) & "'")
                        mStrsql = ""
                        If lDrI.HasRows Then
                            lDrI.Read()
                            ' The WHERE uses the UserName read from the local row, and SyncTag is
                            ' cleared, so a row written by this sync is not treated as a local
                            ' change.
                            mStrsql = "update Users set Pwd='" & SqlText(lRow!Pwd) & "',Wr='" & SqlText(lRow!Wr) & "',DRights='" & SqlText(lRow!DRights) _
                                & "',MRights='" & SqlText(lRow!MRights) & "',DefCashBook='" & SqlText(lRow!DefCashBook) _
                                & "',Ref='" & SqlText(lRow!Ref) & "',ProgLockTime='" & SqlText(lRow!ProgLockTime) _
                                & "',MachineName='" & SqlText(lRow!MachineName) & "',Status='" & SqlText(lRow!Status) _
                                & "',PaymentType='" & SqlText(lRow!PaymentType) & "',LockAplTrade='" & SqlText(lRow!LockAplTrade) _
                                & "',Code='" & SqlText(lRow!Code) & "',UnlockTill='" & SqlText(lRow!UnlockTill) _
                                & "',Department='" & SqlText(lRow!Department) & "',PwdDt='" & SqlText(lRow!PwdDt) _
                                & "',PwdExpDays='" & SqlText(lRow!PwdExpDays) & "',BranchCode='" & SqlText(lRow!BranchCode) _
                                & "',FullName='" & SqlText(lRow!FullName) & "',Add1='" & SqlText(lRow!Add1) _
                                & "',Add2='" & SqlText(lRow!Add2) & "',Add3='" & SqlText(lRow!Add3) _
                                & "',Mobile1='" & SqlText(lRow!Mobile1) & "',Mobile2='" & SqlText(lRow!Mobile2) _
                                & "',Email='" & SqlText(lRow!Email) & "',JoiningDt='" & SqlText(lRow!JoiningDt) _
                                & "',LeftDt='" & SqlText(lRow!LeftDt) _
                                & "',SyncTag='' where UserName='" & SqlText(lDrI!UserName) & "'"
                        Else
                            ' The insert leaves out SyncTag, so new rows get whatever the table
                            ' gives that column.
                            mStrsql = "Insert into Users (UserName,Pwd,Wr,DRights,MRights,DefCashBook,Ref,ProgLockTime,MachineName" _
                                    & ",Status,PaymentType,LockAplTrade,Code,UnlockTill,Department,PwdDt,PwdExpDays,BranchCode,FullName," _
                                    & "Add1,Add2,Add3,Mobile1,Mobile2,Email,JoiningDt,LeftDt) values( '" & SqlText(lRow!UserName) _
                                    & "','" & SqlText(lRow!Pwd) & "','" & SqlText(lRow!Wr) & "','" & SqlText(lRow!DRights) _
                                    & "','" & SqlText(lRow!MRights) & "','" & SqlText(lRow!DefCashBook) & "','" & SqlText(lRow!Ref) _
                                    & "','" & SqlText(lRow!ProgLockTime) & "','" & SqlText(lRow!MachineName) & "','" & SqlText(lRow!Status) _
                                    & "','" & SqlText(lRow!PaymentType) & "','" & SqlText(lRow!LockAplTrade) _
                                    & "','" & SqlText(lRow!Code) & "','" & SqlText(lRow!UnlockTill) & "','" & SqlText(lRow!Department) & "','" & SqlText(lRow!PwdDt) _
                                    & "','" & SqlText(lRow!PwdExpDays) & "','" & SqlText(lRow!BranchCode) _
                                    & "','" & SqlText(lRow!FullName) & "','" & SqlText(lRow!Add1) & "','" & SqlText(lRow!Add2) _
                                    & "','" & SqlText(lRow!Add3) & "','" & SqlText(lRow!Mobile1) & "','" & SqlText(lRow!Mobile2) _
                                    & "','" & SqlText(lRow!Email) _
                                    & "','" & SqlText(lRow!JoiningDt) & "','" & SqlText(lRow!LeftDt) _
                                    & "')"
                        End If
                        ' The reader must be closed before the statement runs on the same
                        ' connection.
                        lDrI.Close()

                        ' Each row gets its own transaction. A failing row is rolled back and
                        ' logged, the loop moves on, and the sync date below is not advanced.
                        Try
                            If db.State = ConnectionState.Closed Then Connect()
                            lTrans = db.BeginTransaction
                            gda.InsertUpdateDeleteRecord(mStrsql, lTrans)
                            lTrans.Commit()
                        Catch ex As Exception
                            lFailed = True
                            ' Once a transaction commits, its Connection is Nothing. So the
                            ' Connection check below skips Rollback when lTrans still refers to an
                            ' earlier row's committed transaction, or is Nothing because
                            ' BeginTransaction failed.
                            If Not IsDBNull(lTrans) Then
                                If lTrans IsNot Nothing AndAlso lTrans.Connection IsNot Nothing Then lTrans.Rollback()
                                CreateTextFile("Errlog_ESMUsers_" & mStatusCode.ToString & ".txt", ex.Message)
                            End If
                        End Try
                        ' Counted for failed rows too, so progress keeps moving past a bad row.
                        MyCount += 1
                    End While
                Finally
                    ' Disposes the row enumerator even if the loop throws.
                    If TypeOf myEnum Is IDisposable Then
                        TryCast(myEnum, IDisposable).Dispose()
                    End If
                End Try
                If Not lFailed Then
                    ' The delete and insert run without a transaction, and the stored date is
                    ' today in dd-MMM-yyyy form.
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='ESMLastSyncDtUsers'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('ESMLastSyncDtUsers','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            ' Parse errors, reader errors and errors while saving the sync date end up here,
            ' logged under the current status code.
            CreateTextFile("Errlog_ESMUsers_" & mStatusCode.ToString & ".txt", ex.Message)
        Finally
            ' Clears the shared response fields so that a later sync cannot read this run's data.
            mStrResponse = ""
            mjArr = Nothing
            mjobj = Nothing
            ldt.Dispose()
        End Try
    End Sub
#End Region

#Region "Security"
    ''' <summary>
    ''' Same flow as ESM_GetUsers, applied to the Security table. Code is the key, the sync date is
    ''' kept under ESMSyncDtSecurity, and errors go to the Errlog_ESMSecur_ files.
    ''' </summary>
    Private Sub ESM_GetSecurity()
        Dim lFailed As Boolean
        Dim lTrans As SqlTransaction
        Dim ldt As DataTable
        Dim lRow As DataRow
        Dim myEnum As IEnumerator
        Dim lDt1 As DateTime
        Dim lDrI As SqlDataReader
        Dim MyCount As Integer
        Dim lData As String

        ldt = New DataTable
        MyCount = 0
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If Not (CheckForInternetConnection()) Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_ESMSecur_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
        Try
            lDrI = gda.GetRecords("select Dt1 from modulename where mCaption='ESMSyncDtSecurity'")
            If lDrI.HasRows Then
                lDrI.Read()
                lDt1 = Format(lDrI.Item("Dt1"), "dd-MMM-yyyy")
            Else
                lDt1 = "01-Apr-2016"
            End If
            lDrI.Close()
            lData = "{""lSuppName"":""" & gESMCode & """,""lDate"":""" & Format(lDt1, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlESMGetSecurity, lData, "POST")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_ESMSecur_" & mStatusCode.ToString & ".txt", mStrResponse)
                Return
            End If
            mjobj = JObject.Parse(mStrResponse)
            ' The rows arrive under ESM_getsecurityResult, and each needs Code, Group, SubGroup
            ' and Desc columns.
            ldt = JsonConvert.DeserializeObject(Of DataTable)(mjobj.GetValue("ESM_getsecurityResult").ToString())

            If Not (mStrResponse Is Nothing) And ldt.Rows.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                BackgroundWorker1.ReportProgress(ldt.Rows.Count)
                Try
                    myEnum = ldt.Rows.GetEnumerator()
                    While myEnum.MoveNext()
                        lRow = CType(myEnum.Current, DataRow)
                        BackgroundWorker1.ReportProgress(CInt(100 / ldt.Rows.Count * MyCount))
                        lDrI = gda.GetRecords("select * from Security with (nolock) where Code='" & SqlText(lRow!Code) & "'")
                        mStrsql = ""
                        If lDrI.HasRows Then
                            lDrI.Read()
                            ' Group and Desc are bracketed because they are SQL keywords. The
                            ' update clears SyncTag, but the insert below does not set it.
                            mStrsql = "update Security set [Group]='" & SqlText(lRow!Group) _
                                & "',SubGroup='" & SqlText(lRow!SubGroup) _
                                & "',[Desc]='" & SqlText(lRow!Desc) _
                                & "',SyncTag='' where Code='" & SqlText(lDrI!Code) & "'"
                        Else
                            mStrsql = "Insert into Security (Code,[Group],SubGroup,[Desc]) values( '" _
                                & SqlText(lRow!Code) & "','" & SqlText(lRow!Group) & "','" & SqlText(lRow!SubGroup) & "','" & SqlText(lRow!Desc) _
                                & "')"
                        End If
                        lDrI.Close()

                        Try
                            If db.State = ConnectionState.Closed Then Connect()
                            lTrans = db.BeginTransaction
                            gda.InsertUpdateDeleteRecord(mStrsql, lTrans)
                            lTrans.Commit()
                        Catch ex As Exception
                            lFailed = True
                            If Not IsDBNull(lTrans) Then
                                If lTrans IsNot Nothing AndAlso lTrans.Connection IsNot Nothing Then lTrans.Rollback()
                                CreateTextFile("Errlog_ESMSecur_" & mStatusCode.ToString & ".txt", ex.Message)
                            End If
                        End Try
                        MyCount += 1
                    End While
                Finally
                    If TypeOf myEnum Is IDisposable Then
                        TryCast(myEnum, IDisposable).Dispose()
                    End If
                End Try
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='ESMSyncDtSecurity'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('ESMSyncDtSecurity','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_ESMSecur_" & mStatusCode.ToString & ".txt", ex.Message)
        Finally
            mStrResponse = ""
            mjArr = Nothing
            mjobj = Nothing
            ldt.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Same flow for the Securitylevel table, keyed by Code and dated under ESMSyncDtSecurityLevel.
    ''' After the rows are applied, it also prunes entries whose UserName no longer exists in Users.
    ''' </summary>
    Private Sub ESM_GetSecurityLevel()
        Dim lFailed As Boolean
        Dim lTrans As SqlTransaction
        Dim ldt As DataTable
        Dim lRow As DataRow
        Dim myEnum As IEnumerator
        Dim lDt1 As DateTime
        Dim lDrI As SqlDataReader
        Dim MyCount As Integer
        Dim lData As String

        ldt = New DataTable
        MyCount = 0
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If Not (CheckForInternetConnection()) Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_ESMSecur_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
        Try
            lDrI = gda.GetRecords("select Dt1 from modulename where mCaption='ESMSyncDtSecurityLevel'")
            If lDrI.HasRows Then
                lDrI.Read()
                lDt1 = Format(lDrI.Item("Dt1"), "dd-MMM-yyyy")
            Else
                lDt1 = "01-Apr-2016"
            End If
            lDrI.Close()
            lData = "{""lSuppName"":""" & gESMCode & """,""lDate"":""" & Format(lDt1, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlESMGetSecurityLevel, lData, "POST")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_ESMSecur_" & mStatusCode.ToString & ".txt", mStrResponse)
                Return
            End If
            mjobj = JObject.Parse(mStrResponse)
            ' The rows arrive under ESM_getsecuritylevelResult, with Code, UserName, Days and
            ' Status columns.
            ldt = JsonConvert.DeserializeObject(Of DataTable)(mjobj.GetValue("ESM_getsecuritylevelResult").ToString())

            If Not (mStrResponse Is Nothing) And ldt.Rows.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                BackgroundWorker1.ReportProgress(ldt.Rows.Count)
                Try
                    myEnum = ldt.Rows.GetEnumerator()
                    While myEnum.MoveNext()
                        lRow = CType(myEnum.Current, DataRow)
                        BackgroundWorker1.ReportProgress(CInt(100 / ldt.Rows.Count * MyCount))
                        ' An existing Code leads to an update that clears SyncTag. Otherwise a new
                        ' row is inserted.
                        lDrI = gda.GetRecords("select * from Securitylevel with (nolock) where Code='" & SqlText(lRow!Code) & "'")
                        mStrsql = ""
                        If lDrI.HasRows Then
                            lDrI.Read()
                            mStrsql = "update Securitylevel set UserName='" & SqlText(lRow!UserName) _
                                & "',Days='" & SqlText(lRow!Days) _
                                & "',[Status]='" & SqlText(lRow!Status) _
                                & "',SyncTag='' where Code='" & SqlText(lDrI!Code) & "'"
                        Else
                            mStrsql = "Insert into Securitylevel (Code,UserName,[Days],[Status]) values( '" _
                                & SqlText(lRow!Code) & "','" & SqlText(lRow!UserName) & "','" & SqlText(lRow!Days) & "','" & SqlText(lRow!Status) _
                                & "')"
                        End If
                        lDrI.Close()

                        Try
                            If db.State = ConnectionState.Closed Then Connect()
                            lTrans = db.BeginTransaction
                            gda.InsertUpdateDeleteRecord(mStrsql, lTrans)
                            lTrans.Commit()
                        Catch ex As Exception
                            lFailed = True
                            If Not IsDBNull(lTrans) Then
                                If lTrans IsNot Nothing AndAlso lTrans.Connection IsNot Nothing Then lTrans.Rollback()
                                CreateTextFile("Errlog_ESMSecur_" & mStatusCode.ToString & ".txt", ex.Message)
                            End If
                        End Try
                        MyCount += 1
                    End While
                Finally
                    If TypeOf myEnum Is IDisposable Then
                        TryCast(myEnum, IDisposable).Dispose()
                    End If
                End Try
                ' Runs whenever rows arrived, even if some failed. Only rows whose UserName
                ' matches no Users row are deleted, because the WHERE tests just u.Username. A
                ' level row for a user that ESM_GetUsers has not yet inserted is therefore
                ' removed.
                gda.InsertUpdateDeleteRecord("delete t from Securitylevel t left join Security s on t.Code=s.Code left join Users u on t.Username=u.Username where u.Username is null ")
                ' The date is advanced only if every row committed, even though the prune above
                ' has already run.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='ESMSyncDtSecurityLevel'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('ESMSyncDtSecurityLevel','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_ESMSecur_" & mStatusCode.ToString & ".txt", ex.Message)
        Finally
            ' Resets the shared response fields the same way the other two syncs do.
            mStrResponse = ""
            mjArr = Nothing
            mjobj = Nothing
            ldt.Dispose()
        End Try
    End Sub

#End Region
End Class
