Imports System.Data.SqlClient
Imports Newtonsoft

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pulls companies changed since the stored LastSyncDtCompany date from the head office
    ''' service, then inserts or updates each one in the company table by Code. Each record is
    ''' written in its own transaction. The stored date moves to today only when every record
    ''' succeeds.
    ''' </summary>
    Private Sub GetCompany()
        Dim lFailed As Boolean
        ' One instance is reused for every record. Each pass overwrites all of its fields before
        ' they are used, so no value carries over from the previous record.
        Dim mCompany As New DataMember.Company
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        ' Declared outside the loop, so after a commit it still refers to the last committed
        ' transaction until the next BeginTransaction replaces it.
        Dim mSqlTrans As SqlTransaction

        Try
            ' With no connection the method ends quietly, without a log entry. If the check itself
            ' throws, the error is logged and the sync still goes ahead.
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
            ' At this point mStatusCode still holds the code left by an earlier request, so the
            ' log file is named after that code.
            CreateTextFile("Errlog_Company_" & (mStatusCode.ToString) & ".txt", ex.Message)
        End Try

        Try
            Dim gR As SqlDataReader
            Dim mLastSyncDt As Date
            ' The stored sync date lives in one modulename row keyed by its caption. The read runs
            ' outside any transaction.
            gR = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtCompany'")
            If gR.HasRows Then
                gR.Read()
                ' The formatted text is converted back into a Date, which drops any time part of
                ' Dt1.
                mLastSyncDt = Format(gR.Item("Dt1"), "dd-MMM-yyyy")
            Else
                ' With no stored row, the request asks for everything changed since this fixed
                ' start date.
                mLastSyncDt = "01-Apr-2016"
            End If
            gR.Close()
            ' Builds the JSON body by hand, e.g. {"lSuppName":"<branch>","lDate":"05-Jan-2024"}.
            ' The branch name is inserted as it is, with no JSON escaping.
            Dim mStrIn As String = "{""lSuppName"":""" + gBranchName + """,""lDate"":""" + Format(mLastSyncDt, "dd-MMM-yyyy") + """}"
            mStrResponse = methodRequest(mUrlBranchGetCompany, mStrIn, "POST")
            ' On a status error the response body goes to the log and the method returns before
            ' touching the stored date, so the next run asks for the same range again.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_Company_" & (mStatusCode.ToString) & ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = Json.Linq.JObject.Parse(mStrResponse)
            ' GetValue returns Nothing when the key is absent. The Count test below then throws,
            ' and the outer Catch logs it.
            mjArr = mjobj.GetValue("branchgetcompanyResult")

            ' And does not short-circuit, so every condition is evaluated. An empty array skips
            ' the whole block, which leaves the stored date unchanged.
            If Not IsNothing(mStrResponse) And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                ' The first report passes the record count rather than a percentage. The
                ' ProgressChanged handler shows any value over 100 as 1.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For i As Integer = 0 To mjArr.Count - 1
                    ' This is the share of records finished before this one. With 4 records it
                    ' reports 0, 25, 50 and 75, so it never reaches 100 inside the loop. With 3
                    ' records, 33.33 and 66.67 convert to 33 and 67.
                    BackgroundWorker1.ReportProgress(100 / mjArr.Count * i)
                    ' Each property takes its JToken through an implicit conversion. A missing or
                    ' mistyped value throws here, which is outside the inner Try, so the outer
                    ' Catch logs it and the remaining records are skipped.
                    mCompany.Code = mjobj("branchgetcompanyResult")(i)("Code")
                    mCompany.Altercode = mjobj("branchgetcompanyResult")(i)("Altercode")
                    mCompany.Name = mjobj("branchgetcompanyResult")(i)("Name")
                    mCompany.Shortname = mjobj("branchgetcompanyResult")(i)("Shortname")
                    mCompany.Address = mjobj("branchgetcompanyResult")(i)("Address")
                    mCompany.Address1 = mjobj("branchgetcompanyResult")(i)("Address1")
                    mCompany.Address2 = mjobj("branchgetcompanyResult")(i)("Address2")
                    mCompany.Telephone = mjobj("branchgetcompanyResult")(i)("Telephone")
                    mCompany.Telephone1 = mjobj("branchgetcompanyResult")(i)("Telephone1")
                    mCompany.Ptax = mjobj("branchgetcompanyResult")(i)("Ptax")
                    mCompany.Psc = mjobj("branchgetcompanyResult")(i)("Psc")
                    mCompany.ContactPerson1 = mjobj("branchgetcompanyResult")(i)("ContactPerson1")
                    mCompany.ContactPerson2 = mjobj("branchgetcompanyResult")(i)("ContactPerson2")
                    mCompany.Contact1Mobile = mjobj("branchgetcompanyResult")(i)("Contact1Mobile")
                    mCompany.Contact2Mobile = mjobj("branchgetcompanyResult")(i)("Contact2Mobile")
                    mCompany.Email = mjobj("branchgetcompanyResult")(i)("Email")
                    mCompany.Status = mjobj("branchgetcompanyResult")(i)("Status")
                    mCompany.Expiry = mjobj("branchgetcompanyResult")(i)("Expiry")
                    mCompany.Dori = mjobj("branchgetcompanyResult")(i)("Dori")
                    mCompany.Generic = mjobj("branchgetcompanyResult")(i)("Generic")
                    mCompany.SCDis = mjobj("branchgetcompanyResult")(i)("SCDis")
                    mCompany.Ssc = mjobj("branchgetcompanyResult")(i)("Ssc")
                    mCompany.Stax = mjobj("branchgetcompanyResult")(i)("Stax")
                    mCompany.Addsc = mjobj("branchgetcompanyResult")(i)("Addsc")
                    mCompany.TrimName = mjobj("branchgetcompanyResult")(i)("TrimName")
                    mCompany.InvPrintOrder = mjobj("branchgetcompanyResult")(i)("InvPrintOrder")
                    mCompany.FDisP = mjobj("branchgetcompanyResult")(i)("FDisP")
                    mCompany.VAT = mjobj("branchgetcompanyResult")(i)("VAT")
                    mCompany.Inclusive = mjobj("branchgetcompanyResult")(i)("Inclusive")
                    mCompany.SaleDisOnTR = mjobj("branchgetcompanyResult")(i)("SaleDisOnTR")
                    mCompany.SeriesLock = mjobj("branchgetcompanyResult")(i)("SeriesLock")
                    mCompany.BrExpLock = mjobj("branchgetcompanyResult")(i)("BrExpLock")
                    mCompany.MTag = mjobj("branchgetcompanyResult")(i)("MTag")
                    mCompany.MinGP = mjobj("branchgetcompanyResult")(i)("MinGP")
                    ' SyncTag is read from the response, but only the insert branch uses it. The
                    ' update branch always clears it.
                    mCompany.SyncTag = mjobj("branchgetcompanyResult")(i)("SyncTag")
                    mCompany.RateDiffCNdt = mjobj("branchgetcompanyResult")(i)("RateDiffCNdt")
                    mCompany.PwdProtect = mjobj("branchgetcompanyResult")(i)("PwdProtect")
                    mCompany.LockAIOCD = mjobj("branchgetcompanyResult")(i)("LockAIOCD")
                    mCompany.LockIMS = mjobj("branchgetcompanyResult")(i)("LockIMS")
                    mCompany.Dis = mjobj("branchgetcompanyResult")(i)("Dis")
                    mCompany.DisFM = mjobj("branchgetcompanyResult")(i)("DisFM")
                    mCompany.CompGroup = mjobj("branchgetcompanyResult")(i)("CompGroup")
                    mCompany.LockBilling = mjobj("branchgetcompanyResult")(i)("LockBilling")
                    mCompany.Gdn = mjobj("branchgetcompanyResult")(i)("Gdn")
                    mCompany.Website = mjobj("branchgetcompanyResult")(i)("Website")
                    mCompany.MailSchedule = mjobj("branchgetcompanyResult")(i)("MailSchedule")
                    mCompany.DivWiseMail = mjobj("branchgetcompanyResult")(i)("DivWiseMail")
                    mCompany.SyncIdMod = mjobj("branchgetcompanyResult")(i)("SyncIdMod")
                    mCompany.BoxConv = mjobj("branchgetcompanyResult")(i)("BoxConv")
                    mCompany.SuppCode = mjobj("branchgetcompanyResult")(i)("SuppCode")
                    mCompany.MaxDueLimit = mjobj("branchgetcompanyResult")(i)("MaxDueLimit")
                    mCompany.SyncNo = mjobj("branchgetcompanyResult")(i)("SyncNo")
                    mCompany.MinPurMargin = mjobj("branchgetcompanyResult")(i)("MinPurMargin")
                    mCompany.Flag = mjobj("branchgetcompanyResult")(i)("Flag")
                    mCompany.Updated_at = mjobj("branchgetcompanyResult")(i)("Updated_at")
                    Try

                        ' The connection is reopened if an earlier step closed it.
                        ' BeginTransaction needs an open connection.
                        If db.State = ConnectionState.Closed Then
                            Connect()
                        End If
                        ' A separate transaction per record means a failing record is rolled back
                        ' alone and the loop moves on.
                        mSqlTrans = db.BeginTransaction
                        ' Code is concatenated unquoted, so it is treated as a number. The lookup
                        ' runs inside the transaction so that it shares the connection with the
                        ' write that follows.
                        gR = gda.GetRecords("select * from company with (nolock) where code=" & mCompany.Code, mSqlTrans)
                        If gR.HasRows Then
                            ' The update rewrites every column from the response and sets SyncTag
                            ' to empty. Text values go through SqlText, while numeric values are
                            ' concatenated directly.
                            mStrsql = "update Company set Name = '" & SqlText(mCompany.Name) & "',Altercode='" & SqlText(mCompany.Altercode) & "',Shortname='" & SqlText(mCompany.Shortname) & "',Address='" & SqlText(mCompany.Address) & "',Address1='" & SqlText(mCompany.Address1) & "',Address2='" & SqlText(mCompany.Address2) & "',Telephone='" & SqlText(mCompany.Telephone) & "',Telephone1='" & SqlText(mCompany.Telephone1) & "',Ptax=" & mCompany.Ptax & ",Psc=" & mCompany.Psc & ",ContactPerson1='" & SqlText(mCompany.ContactPerson1) & "',ContactPerson2='" & SqlText(mCompany.ContactPerson2) & "',Contact1Mobile='" & SqlText(mCompany.Contact1Mobile) & "',Contact2Mobile='" & SqlText(mCompany.Contact2Mobile) & "',Email='" & SqlText(mCompany.Email) & "',Status='" & SqlText(mCompany.Status) & "',Expiry='" & SqlText(mCompany.Expiry) & "',dori='" & SqlText(mCompany.Dori) & "',Generic='" & SqlText(mCompany.Generic) & "',SCDis='" & SqlText(mCompany.SCDis) & "',Ssc=" & mCompany.Ssc & ",Stax=" & mCompany.Stax & ",addsc='" & SqlText(mCompany.Addsc) & "',Trimname='" & SqlText(mCompany.TrimName) & "',InvPrintOrder=" & mCompany.InvPrintOrder & ",FDisP=" & mCompany.FDisP & ",VAT=" & mCompany.VAT & ",Inclusive='" & SqlText(mCompany.Inclusive) & "',SaleDisOnTR='" & SqlText(mCompany.SaleDisOnTR) & "',SeriesLock='" & SqlText(mCompany.SeriesLock) & "',BrExpLock=" & mCompany.BrExpLock & ",mTag='" & SqlText(mCompany.MTag) & "',MinGP=" & mCompany.MinGP & ",RateDiffCNdt='" & mCompany.RateDiffCNdt & "',PwdProtect='" & SqlText(mCompany.PwdProtect) & "',LockAIOCD='" & SqlText(mCompany.LockAIOCD) & "',LockIMS='" & SqlText(mCompany.LockIMS) & "',Dis=" & mCompany.Dis & ",DisFM='" & SqlText(mCompany.DisFM) & "',CompGroup=" & mCompany.CompGroup & ",LockBilling='" & SqlText(mCompany.LockBilling) & "',Gdn=" & mCompany.Gdn & ",Website='" & SqlText(mCompany.Website) & "',MailSchedule='" & SqlText(mCompany.MailSchedule) & "',DivWiseMail='" & SqlText(mCompany.DivWiseMail) & "',SyncIdMod=" & mCompany.SyncIdMod & ",BoxConv='" & SqlText(mCompany.BoxConv) & "',SuppCode=" & mCompany.SuppCode & ",MaxDueLimit=" & mCompany.MaxDueLimit & ",SyncNo=" & mCompany.SyncNo & ",MinPurMargin=" & mCompany.MinPurMargin & ",Flag='" & SqlText(mCompany.Flag) & "',SyncTag='' where code=" & mCompany.Code
                        Else
                            ' The insert column list and the value list must stay in the same
                            ' order: 54 columns, from code through Flag. Adding a field means
                            ' changing both lists in step.
                            mStrsql = "Insert into Company (code,Altercode,name,Shortname,Address,Address1,Address2,Telephone,Telephone1,Ptax,Psc,ContactPerson1,ContactPerson2,Contact1Mobile,Contact2Mobile,Email,Status,Expiry,dori,Generic,SCDis,Ssc,Stax,addsc,TrimName,InvPrintOrder,FDisP,VAT,Inclusive,SaleDisOnTR,SeriesLock,BrExpLock,mTag,MinGP,SyncTag,RateDiffCNdt,PwdProtect,LockAIOCD,LockIMS,Dis,DisFM,CompGroup,LockBilling,Gdn,Website,MailSchedule,DivWiseMail,SyncIdMod,BoxConv,SuppCode,MaxDueLimit,SyncNo,MinPurMargin,Flag) values( " & mCompany.Code _
                                       & ",'" & SqlText(mCompany.Altercode) & "','" & SqlText(mCompany.Name) _
                                       & "','" & SqlText(mCompany.Shortname) & "','" & SqlText(mCompany.Address) _
                                       & "','" & SqlText(mCompany.Address1) & "','" & SqlText(mCompany.Address2) _
                                       & "','" & SqlText(mCompany.Telephone) & "','" & SqlText(mCompany.Telephone1) & "'," & mCompany.Ptax _
                                       & "," & mCompany.Psc _
                                       & ",'" & SqlText(mCompany.ContactPerson1) _
                                       & "','" & SqlText(mCompany.ContactPerson2) & "','" & SqlText(mCompany.Contact1Mobile) _
                                       & "','" & SqlText(mCompany.Contact2Mobile) _
                                       & "','" & SqlText(mCompany.Email) _
                                       & "','" & SqlText(mCompany.Status) _
                                       & "','" & SqlText(mCompany.Expiry) & "','" & SqlText(mCompany.Dori) _
                                       & "','" & SqlText(mCompany.Generic) _
                                       & "','" & SqlText(mCompany.SCDis) _
                                       & "'," & mCompany.Ssc _
                                       & "," & mCompany.Stax _
                                       & ",'" & SqlText(mCompany.Addsc) _
                                       & "','" & SqlText(mCompany.TrimName) _
                                       & "'," & mCompany.InvPrintOrder _
                                       & "," & mCompany.FDisP _
                                       & "," & mCompany.VAT _
                                       & ",'" & SqlText(mCompany.Inclusive) _
                                       & "','" & SqlText(mCompany.SaleDisOnTR) _
                                       & "','" & SqlText(mCompany.SeriesLock) _
                                       & "'," & mCompany.BrExpLock _
                                       & ",'" & SqlText(mCompany.MTag) _
                                       & "'," & mCompany.MinGP & _
                                       ",'" & SqlText(mCompany.SyncTag) _
                                       & "','" & mCompany.RateDiffCNdt _
                                       & "','" & SqlText(mCompany.PwdProtect) _
                                       & "','" & SqlText(mCompany.LockAIOCD) _
                                       & "','" & SqlText(mCompany.LockIMS) _
                                       & "'," & mCompany.Dis _
                                       & ",'" & SqlText(mCompany.DisFM) _
                                       & "'," & mCompany.CompGroup _
                                       & ",'" & SqlText(mCompany.LockBilling) _
                                       & "'," & mCompany.Gdn _
                                       & ",'" & SqlText(mCompany.Website) _
                                       & "','" & SqlText(mCompany.MailSchedule) _
                                       & "','" & SqlText(mCompany.DivWiseMail) _
                                       & "'," & mCompany.SyncIdMod _
                                       & ",'" & SqlText(mCompany.BoxConv) _
                                       & "'," & mCompany.SuppCode _
                                       & "," & mCompany.MaxDueLimit _
                                       & "," & mCompany.SyncNo _
                                       & "," & mCompany.MinPurMargin _
                                       & ",'" & SqlText(mCompany.Flag) & "')"
                        End If
                        ' The reader has to be closed before another command runs on the same
                        ' connection. Otherwise the write fails with an open-reader error.
                        gR.Close()
                        ' Only one of the two statements is ever built, so exactly one write runs
                        ' for each record.
                        gda.InsertUpdateDeleteRecord(mStrsql, mSqlTrans)
                        ' After Commit the transaction's Connection becomes Nothing. That is what
                        ' stops the Catch from rolling back a finished transaction.
                        mSqlTrans.Commit()
                    Catch ex As Exception
                        ' Any failed record blocks the date update after the loop, so the next run
                        ' requests the whole range again and reapplies the records that already
                        ' succeeded.
                        lFailed = True
                        If Not IsDBNull(mSqlTrans) Then
                            ' Rollback is attempted only while the transaction is still live.
                            ' Suppose a later pass fails in Connect, before BeginTransaction:
                            ' mSqlTrans still points at the earlier committed transaction, so the
                            ' rollback is skipped and only the log entry is written.
                            If mSqlTrans IsNot Nothing AndAlso mSqlTrans.Connection IsNot Nothing Then mSqlTrans.Rollback()
                            CreateTextFile("Errlog_Company_" & (mStatusCode.ToString) & ".txt", ex.Message)
                        End If
                    End Try
                Next
                ' This runs only when at least one record arrived and none failed.
                If Not lFailed Then
                    ' Deleting first and then inserting keeps a single LastSyncDtCompany row.
                    ' These two statements run outside any transaction.
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtCompany'")
                    ' Today's date is stored, not the newest Updated_at, so the next run asks for
                    ' changes from today onward.
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtCompany','" & Format(Now(), "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            ' Catches parse errors, a missing result array, field conversion failures and any
            ' failure in the date read or the date update.
            CreateTextFile("Errlog_Company_" & (mStatusCode.ToString) & ".txt", ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Follows the same flow as GetCompany for the salt table, using LastSyncDtSalt and the
    ''' Errlog_Salt_ log files.
    ''' </summary>
    Private Sub GetSalt()
        Dim lFailed As Boolean
        ' One instance is reused for every record, and all of its fields are reassigned on each
        ' pass.
        Dim mSalt As New DataMember.Salt
        Application.DoEvents()
        TimerAPI.Interval = mInterval

        Dim mSqlTrans As SqlTransaction

        Try
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_Salt_" & (mStatusCode.ToString) & ".txt", ex.Message)
        End Try

        Try
            Dim gR As SqlDataReader
            Dim mLastSyncDt As Date
            ' If this read finds no row, the fixed start date below is used for the request.
            gR = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtSalt'")
            If gR.HasRows Then
                gR.Read()
                mLastSyncDt = Format(gR.Item("Dt1"), "dd-MMM-yyyy")
            Else
                mLastSyncDt = "01-Apr-2016"
            End If
            gR.Close()
            Dim mStrIn As String = "{""lSuppName"":""" + gBranchName + """,""lDate"":""" + Format(mLastSyncDt, "dd-MMM-yyyy") + """}"
            ' On success mStatusCode is set to a 2xx code. CheckStatusErr then decides, from that
            ' code, whether to stop here.
            mStrResponse = methodRequest(mUrlBranchGetSalt, mStrIn, "POST")

            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_Salt_" & (mStatusCode.ToString) & ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = Json.Linq.JObject.Parse(mStrResponse)
            ' If the result key is missing, mjArr becomes Nothing and the Count check below throws
            ' into the outer Catch.
            mjArr = mjobj.GetValue("branchgetsaltResult")

            If Not IsNothing(mStrResponse) And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For i As Integer = 0 To mjArr.Count - 1
                    ' With 5 records this reports 0, 20, 40, 60 and 80.
                    BackgroundWorker1.ReportProgress(100 / mjArr.Count * i)
                    mSalt.Code = mjobj("branchgetsaltResult")(i)("Code")
                    mSalt.Name = mjobj("branchgetsaltResult")(i)("Name")
                    mSalt.Altercode = mjobj("branchgetsaltResult")(i)("Altercode")
                    mSalt.TrimName = mjobj("branchgetsaltResult")(i)("TrimName")
                    mSalt.PresReq = mjobj("branchgetsaltResult")(i)("PresReq")
                    mSalt.Status = mjobj("branchgetsaltResult")(i)("Status")
                    mSalt.SaltType = mjobj("branchgetsaltResult")(i)("SaltType")
                    mSalt.Flag = mjobj("branchgetsaltResult")(i)("Flag")
                    mSalt.Updated_at = mjobj("branchgetsaltResult")(i)("Updated_at")
                    Try
                        If db.State = ConnectionState.Closed Then
                            Connect()
                        End If
                        mSqlTrans = db.BeginTransaction
                        ' The record is matched only on its numeric Code. Finding a row chooses
                        ' the update branch, and finding none chooses the insert.
                        gR = gda.GetRecords("select * from salt with (nolock) where code=" & mSalt.Code, mSqlTrans)
                        If gR.HasRows Then
                            ' The update sets SyncTag to empty. The insert below leaves SyncTag at
                            ' whatever default the table gives it.
                            mStrsql = "update salt set Name = '" & SqlText(mSalt.Name) & "',Altercode='" _
                           & SqlText(mSalt.Altercode) & "',Trimname='" _
                           & SqlText(mSalt.TrimName) & "',PresReq='" _
                           & SqlText(mSalt.PresReq) & "',status='" _
                           & SqlText(mSalt.Status) & "',SaltType='" _
                           & SqlText(mSalt.SaltType) & "',Flag='" _
                           & SqlText(mSalt.Flag) & "',SyncTag='' where code=" & mSalt.Code

                        Else
                            ' Code goes in unquoted as a number. The seven text fields are quoted
                            ' and passed through SqlText.
                            mStrsql = "Insert into salt (Code,Name,Altercode,TrimName,PresReq,Status,SaltType,Flag) values( " _
                                      & mSalt.Code _
                                      & ",'" & SqlText(mSalt.Name) _
                                      & "','" & SqlText(mSalt.Altercode) _
                                      & "','" & SqlText(mSalt.TrimName) _
                                      & "','" & SqlText(mSalt.PresReq) _
                                      & "','" & SqlText(mSalt.Status) _
                                      & "','" & SqlText(mSalt.SaltType) _
                                      & "','" & SqlText(mSalt.Flag) & "')"
                        End If
                        ' The lookup reader is closed before the write runs on the same
                        ' connection.
                        gR.Close()
                        gda.InsertUpdateDeleteRecord(mStrsql, mSqlTrans)
                        mSqlTrans.Commit()
                    Catch ex As Exception
                        ' One failed record is enough to keep LastSyncDtSalt where it was, so the
                        ' whole range is fetched again next time.
                        lFailed = True
                        If Not IsDBNull(mSqlTrans) Then
                            If mSqlTrans IsNot Nothing AndAlso mSqlTrans.Connection IsNot Nothing Then mSqlTrans.Rollback()
                            ' The entry written here is the full response text, not the exception
                            ' message.
                            CreateTextFile("Errlog_Salt_" & (mStatusCode.ToString) & ".txt", mStrResponse)
                        End If
                    End Try
                Next
                ' The date advances only when the response held at least one record and every one
                ' of them committed.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtSalt'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtSalt','" & Format(Now(), "dd-MMM-yyyy") & "')")
                End If
            End If

        Catch ex As Exception
            ' Any earlier failure is logged with the response text. That text can be Nothing if
            ' the failure came before the request.
            CreateTextFile("Errlog_Salt_" & (mStatusCode.ToString) & ".txt", mStrResponse)
        End Try

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, e.g. O'Brien
    ''' becomes O''Brien. It is the only escaping applied to the text fields in the statements
    ''' above.
    ''' </summary>
    Private Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

End Class
