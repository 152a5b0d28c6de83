' Pulls per-account extra settings from a head-office endpoint and writes them into the local
' AcmExtra table, reporting progress through BackgroundWorker1. GetAcmExtra posts the branch name
' and last sync date, parses the returned JSON array, then handles each element in its own
' transaction: it finds the local account by HoCode and Slcd and updates that account's AcmExtra
' row. The response, parsed objects, status code and SQL text are kept in form-level fields shared
' with other parts of FrmSync. When the worker completes, the progress bar is hidden, and TimerAPI
' is re-enabled unless mError was set.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    ''will capture response for passing
    '' will capture any status code error

    Private Sub GetAcmExtra()
        Dim mTrns As SqlTransaction
        Dim mdrSync As SqlDataReader
        Dim mcAcmExtra As DataMember.AcmExtra

        'means this sub will run in background   
        Application.DoEvents()
        TimerAPI.Interval = mInterval

        Try
            ' With no connection the sync ends quietly, but if the check itself throws, the error
            ' is logged and the request is still attempted.
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
            Call CreateTextFile("Errlog_AcmExtra_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try

            ' The date goes out as day, abbreviated month name and four-digit year, built by plain
            ' string concatenation.
            Dim lPostValue As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(mLastAcmSyncDt, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlBranchGetAcmExtra, lPostValue, "POST")
            ' On a status error, the response body is logged to a file whose name carries the
            ' status code.
            If CheckStatusErr() = True Then
                Call CreateTextFile("Errlog_AcmExtra_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If


            mjobj = JObject.Parse(mStrResponse)
            mjArr = CType(mjobj.GetValue("branchgetacmextraResult"), JArray)
            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                ' This first report passes the raw row count, not a percentage, so 250 rows
                ' reports 250, which ProgressChanged turns into a bar value of 1.
                BackgroundWorker1.ReportProgress(mjArr.Count)

                For i = 0 To mjArr.Count - 1
                    ' The percentage is 100 / count * i, rounded by CInt; for 3 rows that gives 0,
                    ' 33 and 67, so the loop never reports 100.
                    BackgroundWorker1.ReportProgress(CInt(100 / mjArr.Count * i))

                    ' These conversions sit outside the inner Try, so a value that fails
                    ' conversion goes to the outer Catch and stops all remaining rows.
                    mcAcmExtra.Code = CInt(mjobj("branchgetacmextraResult")(i)("Code"))
                    mcAcmExtra.Slcd = CStr(mjobj("branchgetacmextraResult")(i)("Slcd"))
                    mcAcmExtra.Cnsettlement = CInt(mjobj("branchgetacmextraResult")(i)("Cnsettlement"))
                    mcAcmExtra.NarcoLicence = CStr(mjobj("branchgetacmextraResult")(i)("NarcoLicence"))
                    mcAcmExtra.ShortExpMonth = CInt(mjobj("branchgetacmextraResult")(i)("ShortExpMonth"))
                    mcAcmExtra.CustCat = CInt(mjobj("branchgetacmextraResult")(i)("CustCat"))
                    mcAcmExtra.MICRCode = CStr(mjobj("branchgetacmextraResult")(i)("MICRCode"))
                    mcAcmExtra.PIN = CInt(mjobj("branchgetacmextraResult")(i)("PIN"))
                    mcAcmExtra.Updated_at = CDate(mjobj("branchgetacmextraResult")(i)("Updated_at"))
                    mcAcmExtra.CCAltercode = CStr(mjobj("branchgetacmextraResult")(i)("CCAltercode"))
                    mcAcmExtra.BankChg = CDbl(mjobj("branchgetacmextraResult")(i)("BankChg"))
                    mcAcmExtra.ReOrderDays = CInt(mjobj("branchgetacmextraResult")(i)("ReOrderDays"))
                    mcAcmExtra.GSTType = CStr(mjobj("branchgetacmextraResult")(i)("GSTType"))

                    Try
                        If db.State = ConnectionState.Closed Then
                            Call Connect()
                        End If
                        ' Each row gets its own transaction, so a failing row rolls back alone and
                        ' the loop moves on to the next one.
                        mTrns = db.BeginTransaction
                        ''Chk CCC Code
                        Dim mCustCat As Integer = 0
                        If mcAcmExtra.CCAltercode <> "" Then
                            mCustCat = gda.GetRecordsCount("select code from master where altercode='" & Replace(mcAcmExtra.CCAltercode, "'", "''") & "' and slcd = 'CC'", mTrns)
                        End If

                        ' If no local account matches, mStrsql stays empty and the row is skipped
                        ' without a log entry; only the first matching row is read.
                        mdrSync = gda.GetRecords("select * from Acm with (nolock) where HoCode='" & mcAcmExtra.Code & "' and slcd='" & Replace(mcAcmExtra.Slcd, "'", "''") & "'", mTrns)
                        mStrsql = ""
                        If mdrSync.HasRows = True Then
                            mdrSync.Read()

                            ' CustCat takes the local code of the CC master matching CCAltercode, or 0
                            ' when CCAltercode is empty, not the received head-office CustCat.
                            mStrsql = "update AcmExtra set Cnsettlement = " & mcAcmExtra.Cnsettlement & ",NarcoLicence='" & Replace(mcAcmExtra.NarcoLicence, "'", "''") & "',ShortExpMonth=" & mcAcmExtra.ShortExpMonth & ",CustCat=" & mCustCat & ",MICRCode='" & Replace(mcAcmExtra.MICRCode, "'", "''") & "',BankChg=" & mcAcmExtra.BankChg.ToString(Globalization.CultureInfo.InvariantCulture) & ", PIN = " & mcAcmExtra.PIN & ", ReOrderDays = " & mcAcmExtra.ReOrderDays & ",GSTtype='" & Replace(mcAcmExtra.GSTType, "'", "''") & "'" & " where code = " & mdrSync("code")

                        End If
                        ' The reader must be closed before the update runs on the same connection.
                        mdrSync.Close()
                        If mStrsql <> "" Then
                            gda.InsertUpdateDeleteRecord(mStrsql, mTrns, Nothing)
                        End If
                        ' The commit runs even when there was nothing to update.
                        mTrns.Commit()

                    Catch ex As Exception
                        If Not IsDBNull(mTrns) Then
                            ' Rollback is attempted only while the transaction is still bound to a
                            ' connection.
                            If mTrns IsNot Nothing AndAlso mTrns.Connection IsNot Nothing Then mTrns.Rollback()
                            Call CreateTextFile("Errlog_AcmExtra_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                Next
            End If
        Catch ex As Exception
            Call CreateTextFile("Errlog_AcmExtra_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged

        If e.ProgressPercentage > 0 Then
            ProgressBar1.Visible = True
        End If

        ' Values over 100, such as the raw row count, would be out of range for the bar, so they
        ' are shown as 1.
        If e.ProgressPercentage > 100 Then
            ProgressBar1.Value = 1
        Else
            ProgressBar1.Value = e.ProgressPercentage
        End If
    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ProgressBar1.Visible = False
        ''this will further enable timer Api
        If Not mError Then
            ' Re-enabling the timer, whose interval was set from mInterval, schedules the next
            ' sync cycle.
            TimerAPI.Enabled = True
        End If
        mError = False
    End Sub
End Class
