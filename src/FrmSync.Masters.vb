Imports Newtonsoft.Json
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Pulls masters changed since the stored LastSyncDtMaster date for this branch, then inserts
    ''' or updates each one locally in its own transaction. Records are matched on the Altercode and
    ''' Slcd pair, and the stored date moves to today only when every record was written.
    ''' </summary>
    Private Sub GetMasters()
        Dim lFailed As Boolean
        Dim drMaster As SqlDataReader, mCode As Long, dLastSyncDt As Date, mStrSuppJson As String
        Dim TA As SqlTransaction
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If Not CheckForInternetConnection() Then
                Exit Sub
            End If
        Catch ex As Exception
            ' If the connectivity check throws, the error is logged and the request still goes
            ' ahead; only a False result ends the sync.
            CreateTextFile("Errlog_Master_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
        Dim mMaster As DataMember.Master
        Try
            drMaster = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtMaster'")
            If drMaster.HasRows Then
                drMaster.Read()
                ' Formatting to dd-MMM-yyyy and converting back drops any time part, so the
                ' request carries a whole day.
                dLastSyncDt = Format(drMaster("Dt1"), "dd-MMM-yyyy")
            Else
                dLastSyncDt = "01-Apr-2016"
            End If
            drMaster.Close()
            ' The body is a JSON object built by hand, with lSuppName set to the branch name and
            ' lDate in dd-MMM-yyyy form.
            mStrSuppJson = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(dLastSyncDt, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlBranchGetMaster, mStrSuppJson, "POST")
            ' On an error status the raw response is logged and the stored date is not touched, so
            ' the next run asks for the same range again.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_Master_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If
            ' A response that is not a JSON object throws here. If branchgetmasterResult is
            ' absent, GetValue gives Nothing and the Count check throws. Both cases are logged by
            ' the outer Catch.
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("branchgetmasterResult")
            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                ' The first report carries the record count rather than a percentage.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For mCount As Int32 = 0 To mjArr.Count - 1
                    ' mCount starts at 0, so for 4 records this reports 0, 25, 50 and 75.
                    BackgroundWorker1.ReportProgress(100 / mjArr.Count * mCount)
                    ' Each field is read by name from the same array element and converted from
                    ' JToken to the field's type. The same mMaster is reused, and these fields are
                    ' overwritten on every pass.
                    mMaster.Code = mjobj("branchgetmasterResult")(mCount)("Code")
                    mMaster.Name = mjobj("branchgetmasterResult")(mCount)("Name")
                    mMaster.TrimName = mjobj("branchgetmasterResult")(mCount)("TrimName")
                    mMaster.Altercode = mjobj("branchgetmasterResult")(mCount)("Altercode")
                    mMaster.Slcd = mjobj("branchgetmasterResult")(mCount)("Slcd")
                    mMaster.Address = mjobj("branchgetmasterResult")(mCount)("Address")
                    mMaster.Address1 = mjobj("branchgetmasterResult")(mCount)("Address1")
                    mMaster.Address2 = mjobj("branchgetmasterResult")(mCount)("Address2")
                    mMaster.Telephone = mjobj("branchgetmasterResult")(mCount)("Telephone")
                    mMaster.Telephone1 = mjobj("branchgetmasterResult")(mCount)("Telephone1")
                    mMaster.Mobile = mjobj("branchgetmasterResult")(mCount)("Mobile")
                    mMaster.Email = mjobj("branchgetmasterResult")(mCount)("Email")
                    mMaster.Status = mjobj("branchgetmasterResult")(mCount)("Status")
                    mMaster.Transport = mjobj("branchgetmasterResult")(mCount)("Transport")
                    mMaster.LockDate = mjobj("branchgetmasterResult")(mCount)("LockDate")
                    mMaster.Under = mjobj("branchgetmasterResult")(mCount)("Under")
                    mMaster.BranchCode = mjobj("branchgetmasterResult")(mCount)("BranchCode")
                    mMaster.MasterType = mjobj("branchgetmasterResult")(mCount)("MasterType")
                    mMaster.MonthlyTarget = mjobj("branchgetmasterResult")(mCount)("MonthlyTarget")
                    mMaster.Commission = mjobj("branchgetmasterResult")(mCount)("Commission")
                    mMaster.FldDec1 = mjobj("branchgetmasterResult")(mCount)("FldDec1")
                    mMaster.FldDec2 = mjobj("branchgetmasterResult")(mCount)("FldDec2")
                    mMaster.Updated_at = mjobj("branchgetmasterResult")(mCount)("Updated_at")
                    mMaster.IGST = mjobj("branchgetmasterResult")(mCount)("IGST")
                    mMaster.CGST = mjobj("branchgetmasterResult")(mCount)("CGST")
                    mMaster.SGST = mjobj("branchgetmasterResult")(mCount)("SGST")
                    Try
                        ' Reconnects when the shared connection is closed, since the transaction
                        ' below needs it open.
                        If db.State = ConnectionState.Closed Then Connect()
                        ' One transaction per record, so a failure rolls back only that record and
                        ' the loop moves on.
                        TA = db.BeginTransaction
                        ' The lookup runs on the same transaction and matches on Altercode plus
                        ' Slcd rather than Code. Doubling single quotes keeps a value such as
                        ' Shop's inside its literal as Shop''s.
                        drMaster = gda.GetRecords("select * from master with (nolock) where altercode='" & Replace(mMaster.Altercode, "'", "''") & "' and slcd ='" & Replace(mMaster.Slcd, "'", "''") & "'", TA)
                        If drMaster.HasRows Then
                            ' An existing row keeps its local Code, while the incoming Code goes
                            ' into HOcode and SyncTag is cleared. Text fields and LockDate are
                            ' quoted, and Under and the numeric fields are appended as they are.
                            mStrsql = "update Master set Name = '" & Replace(mMaster.Name, "'", "''") & "',Address='" & Replace(mMaster.Address, "'", "''") & "',Address1='" & Replace(mMaster.Address1, "'", "''") & _
                            "',Address2='" & Replace(mMaster.Address2, "'", "''") & "',Mobile='" & Replace(mMaster.Mobile, "'", "''") & "',Email='" & Replace(mMaster.Email, "'", "''") & "',Status='" & Replace(mMaster.Status, "'", "''") & _
                            "',TrimName='" & Replace(mMaster.TrimName, "'", "''") & "',Telephone='" & Replace(mMaster.Telephone, "'", "''") & "',Telephone1='" & Replace(mMaster.Telephone1, "'", "''") & _
                            "',Transport='" & Replace(mMaster.Transport, "'", "''") & "',LockDate='" & mMaster.LockDate & "',Under=" & mMaster.Under & ",BranchCode='" & _
                            Replace(mMaster.BranchCode, "'", "''") & "',mastertype='" & Replace(mMaster.MasterType, "'", "''") & "',HOcode=" & mMaster.Code & _
                            ",MonthlyTarget=" & mMaster.MonthlyTarget & ",Commission=" & mMaster.Commission & ",FldDec1=" & mMaster.FldDec1 & _
                            ",FldDec2=" & mMaster.FldDec2 & ",SyncTag='',IGST=" & mMaster.IGST & ",CGST=" & mMaster.CGST & ",SGST=" & mMaster.SGST & " where altercode = '" & Replace(mMaster.Altercode, "'", "''") & "' and slcd='" & Replace(mMaster.Slcd, "'", "''") & "'"
                        Else
                            ' The new local code is one more than the current maximum, read inside
                            ' the transaction. An empty table gives 0 + 1 = 1, and a maximum of 57
                            ' gives 58.
                            mCode = gda.GetRecordsCount("select isnull(max(code),0) + 1 from master", TA)
                            ' A new row gets the generated local code in Code and the incoming
                            ' Code in HOcode, the same place the update puts it. SyncTag is not
                            ' set here.
                            mStrsql = "Insert into Master (Code,Name,Altercode,Slcd,Address,Address1,Address2,Mobile,Email,Status,TrimName,Telephone,Telephone1,Transport,LockDate,Under,HOcode,BranchCode,mastertype,MonthlyTarget,Commission,FldDec1,FldDec2,IGST,CGST,SGST) values( " & mCode & ",'" & _
                            Replace(mMaster.Name, "'", "''") & "','" & Replace(mMaster.Altercode, "'", "''") & "','" & Replace(mMaster.Slcd, "'", "''") & "','" & Replace(mMaster.Address, "'", "''") & "','" & Replace(mMaster.Address1, "'", "''") & _
                            "','" & Replace(mMaster.Address2, "'", "''") & "','" & Replace(mMaster.Mobile, "'", "''") & "','" & Replace(mMaster.Email, "'", "''") & "','" & Replace(mMaster.Status, "'", "''") & "','" & _
                            Replace(mMaster.TrimName, "'", "''") & "','" & Replace(mMaster.Telephone, "'", "''") & "','" & Replace(mMaster.Telephone1, "'", "''") & "','" & Replace(mMaster.Transport, "'", "''") & "','" & mMaster.LockDate & "'," & _
                            mMaster.Under & "," & mMaster.Code & ",'" & Replace(mMaster.BranchCode, "'", "''") & "','" & Replace(mMaster.MasterType, "'", "''") & "'," & _
                           mMaster.MonthlyTarget & "," & mMaster.Commission & "," & mMaster.FldDec1 & "," & mMaster.FldDec2 & "," & mMaster.IGST & "," & mMaster.CGST & "," & mMaster.SGST & ")"
                        End If

                        ' The write below runs on the same connection, so the lookup reader has to
                        ' be closed first.
                        drMaster.Close()
                        gda.InsertUpdateDeleteRecord(mStrsql, TA)
                        TA.Commit()
                    Catch ex As Exception
                        ' Marks the run as failed so the stored sync date is not advanced and this
                        ' record is requested again next time.
                        lFailed = True
                        If drMaster IsNot Nothing Then drMaster.Close()
                        If Not IsDBNull(TA) Then
                            ' SqlTransaction.Connection is Nothing once the transaction has been
                            ' committed or rolled back, so only a transaction still in progress is
                            ' rolled back.
                            If TA IsNot Nothing AndAlso TA.Connection IsNot Nothing Then TA.Rollback()
                            CreateTextFile("Errlog_Master_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                Next
                ' Runs only when no record failed. The delete and then insert leave one row for
                ' the caption, holding today's date with no time part, and neither statement uses
                ' a transaction.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtMaster'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtMaster','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            ' A failure reading the stored date, sending the request or parsing the response lands
            ' here and is logged, and the stored date stays unchanged.
            CreateTextFile("Errlog_Master_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

End Class
