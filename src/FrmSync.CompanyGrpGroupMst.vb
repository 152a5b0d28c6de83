' Pulls company-group and group-master records from the branch web service and copies them into
' the local companygroup and groupmst tables. Each method reads its last sync date from modulename
' and posts it with the branch name to the service. It then upserts every returned record in its
' own transaction and reports progress through BackgroundWorker1. Both methods share the
' form-level fields mStrResponse, mjobj, mjArr, mStatusCode, mStrsql and the db connection, so
' they must not run at the same time. Errors go to text files whose names include the current
' status code.
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Math
Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Syncs company groups. The stored sync date moves forward only after a non-empty, successful
    ''' response whose records all saved, so a failed run asks again for the same range next time.
    ''' </summary>
    Private Sub GetCompanyGrp()
        Dim lFailed As Boolean
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Dim dCompanyGrp As DataMember.CompanyGrp
        Try
            ' When there is no connection the method returns before any request or database write.
            ' An exception from the check itself is only logged, and the method goes on to the
            ' request.
            If CheckForInternetConnection = False Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_CompanyGrp_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try
            Dim rsTemp As SqlDataReader
            Dim dt_app As Date
            rsTemp = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtCompGrp'")
            If rsTemp.HasRows Then
                rsTemp.Read()
                ' Formatting and converting back to Date drops any time part, so the request is
                ' always for whole days.
                dt_app = Format(rsTemp.Item("Dt1"), "dd-MMM-yyyy")
            Else
                ' With no stored row, the first run asks for everything since this fixed fallback
                ' date.
                dt_app = "01-Apr-2016"
            End If
            rsTemp.Close()
            ' The body is assembled by hand as {"lSuppName":"<branch>","lDate":"<dd-MMM-yyyy>"},
            ' using the same date format the sync row is written in.
            Dim stringbody As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(dt_app, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlBranchGetCompanyGrp, stringbody, "POST")
            ' On an error status the raw response is logged and the method exits. The sync date
            ' stays as it was.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_CompanyGrp_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("branchgetcompanygrpResult")
            ' An empty result array or a non-2xx status skips all writes and leaves the sync date
            ' unchanged.
            If mStrResponse IsNot Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                ' The first report sends the record count. Each loop pass then sends a percentage.
                ' With 3 records, 100/3*i gives 0, 33.3 and 66.7, which round to 0, 33 and 67.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For i As Integer = 0 To mjArr.Count - 1
                    BackgroundWorker1.ReportProgress(((100 / mjArr.Count) * i))
                    dCompanyGrp.Code = mjobj.Item("branchgetcompanygrpResult")(i).Item("Code")
                    dCompanyGrp.Name = mjobj.Item("branchgetcompanygrpResult")(i).Item("Name")
                    dCompanyGrp.Altercode = mjobj.Item("branchgetcompanygrpResult")(i).Item("Altercode")
                    dCompanyGrp.TrimName = mjobj.Item("branchgetcompanygrpResult")(i).Item("TrimName")
                    dCompanyGrp.Weblogin = mjobj.Item("branchgetcompanygrpResult")(i).Item("Weblogin")
                    dCompanyGrp.Updated_at = mjobj.Item("branchgetcompanygrpResult")(i).Item("Updated_at")
                    Dim tran As SqlClient.SqlTransaction
                    Try
                        If db.State = ConnectionState.Closed Then
                            Connect()
                        End If
                        ' Each record gets its own transaction. A failure rolls back only that
                        ' record, and the loop carries on with the next one.
                        tran = db.BeginTransaction()
                        ' Whether the code already exists decides between update and insert. The
                        ' lookup runs inside the same transaction.
                        Dim cmdFind As New SqlCommand("select * from companygroup with (nolock) where code=@Code", db, tran)
                        cmdFind.Parameters.AddWithValue("@Code", dCompanyGrp.Code)
                        rsTemp = cmdFind.ExecuteReader()
                        If rsTemp.HasRows Then
                            ' An update clears SyncTag. An insert leaves SyncTag to the table's
                            ' default.
                            mStrsql = "update companygroup set Name = @Name,Altercode=@Altercode,Trimname=@TrimName,Weblogin=@Weblogin,SyncTag='' where code=@Code"
                        Else
                            mStrsql = "Insert into companygroup (Code,Name,TrimName,Altercode,Weblogin) values(@Code,@Name,@TrimName,@Altercode,@Weblogin)"
                        End If
                        ' The reader has to be closed before cmdSave runs, because the same
                        ' connection cannot run a second command while a reader is still open on
                        ' it.
                        rsTemp.Close()
                        Dim cmdSave As New SqlCommand(mStrsql, db, tran)
                        cmdSave.Parameters.AddWithValue("@Code", dCompanyGrp.Code)
                        ' Appending "" turns a missing JSON value (Nothing) into an empty string,
                        ' so the column gets "" rather than a null.
                        cmdSave.Parameters.AddWithValue("@Name", dCompanyGrp.Name & "")
                        cmdSave.Parameters.AddWithValue("@TrimName", dCompanyGrp.TrimName & "")
                        cmdSave.Parameters.AddWithValue("@Altercode", dCompanyGrp.Altercode & "")
                        cmdSave.Parameters.AddWithValue("@Weblogin", dCompanyGrp.Weblogin & "")
                        cmdSave.ExecuteNonQuery()
                        tran.Commit()
                    Catch ex As Exception
                        ' Setting the flag keeps the sync date from advancing, so records that
                        ' failed are requested again on the next run.
                        lFailed = True
                        If IsDBNull(tran) = False Then
                            ' Rollback is attempted only while the transaction still has a live
                            ' connection.
                            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                            CreateTextFile("Errlog_CompanyGrp_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                Next
                ' Delete-then-insert keeps one LastSyncDtCompGrp row. Today's date is stored, so
                ' the next run asks only for changes from today. This runs only when the response
                ' held at least one record and none of them failed.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtCompGrp'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtCompGrp','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            ' Any parse, request or database error outside the per-record block lands here. No
            ' sync date is written in that case.
            CreateTextFile("Errlog_CompanyGrp_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Syncs group masters the same way as company groups, tracked by its own LastSyncDtGrpMst row.
    ''' Each record also carries an Under value.
    ''' </summary>
    Private Sub GetGroupMst()
        Dim lFailed As Boolean
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Dim dGroupMst As DataMember.GroupMst
        Try
            If CheckForInternetConnection = False Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_GrpMst_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try
            Dim rsTemp As SqlDataReader
            Dim dt_app As Date
            rsTemp = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtGrpMst'")
            If rsTemp.HasRows Then
                rsTemp.Read()
                dt_app = Format(rsTemp.Item("Dt1"), "dd-MMM-yyyy")
            Else
                dt_app = "01-Apr-2016"
            End If
            rsTemp.Close()
            Dim stringbody As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(dt_app, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlBranchGetGroupMst, stringbody, "POST")
            ' A status error logs the response to the GrpMst log and leaves the stored date
            ' unchanged.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_GrpMst_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("branchgetgroupmstResult")
            ' The same guard applies here: a non-empty array and a 2xx status are both needed
            ' before anything is written.
            If mStrResponse IsNot Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For i As Integer = 0 To mjArr.Count - 1
                    BackgroundWorker1.ReportProgress(((100 / mjArr.Count) * i))
                    dGroupMst.Code = mjobj.Item("branchgetgroupmstResult")(i).Item("Code")
                    dGroupMst.Name = mjobj.Item("branchgetgroupmstResult")(i).Item("Name")
                    dGroupMst.TrimName = mjobj.Item("branchgetgroupmstResult")(i).Item("TrimName")
                    dGroupMst.Updated_at = mjobj.Item("branchgetgroupmstResult")(i).Item("Updated_at")
                    dGroupMst.Under = mjobj.Item("branchgetgroupmstResult")(i).Item("Under")

                    Dim tran As SqlClient.SqlTransaction
                    Try
                        If db.State = ConnectionState.Closed Then
                            Connect()
                        End If
                        ' Here too, each record is saved and committed in its own transaction.
                        tran = db.BeginTransaction()
                        Dim cmdFind As New SqlCommand("select * from groupmst with (nolock) where code=@Code", db, tran)
                        cmdFind.Parameters.AddWithValue("@Code", dGroupMst.Code)
                        rsTemp = cmdFind.ExecuteReader()
                        If rsTemp.HasRows Then
                            mStrsql = "update groupmst set Name = @Name,Trimname=@TrimName,Under=@Under,SyncTag='' where code=@Code"
                        Else
                            mStrsql = "Insert into groupmst (Code,Name,TrimName,Under) values(@Code,@Name,@TrimName,@Under)"
                        End If
                        rsTemp.Close()
                        Dim cmdSave As New SqlCommand(mStrsql, db, tran)
                        cmdSave.Parameters.AddWithValue("@Code", dGroupMst.Code)
                        cmdSave.Parameters.AddWithValue("@Name", dGroupMst.Name & "")
                        cmdSave.Parameters.AddWithValue("@TrimName", dGroupMst.TrimName & "")
                        ' Under is bound exactly as read from the JSON, without the empty-string
                        ' conversion used for the text fields.
                        cmdSave.Parameters.AddWithValue("@Under", dGroupMst.Under)
                        cmdSave.ExecuteNonQuery()
                        tran.Commit()
                    Catch ex As Exception
                        lFailed = True
                        If IsDBNull(tran) = False Then
                            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                            CreateTextFile("Errlog_GrpMst_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                Next
                ' The date is replaced only if every group-master record saved. Today's date is
                ' written, matching the company-group rule.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtGrpMst'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtGrpMst','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            ' Errors outside the record loop are logged here, and the group-master sync date is
            ' left untouched.
            CreateTextFile("Errlog_GrpMst_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub
End Class
