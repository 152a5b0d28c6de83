' Pulls master rows with slcd HC and IC, plus company groups, from a web service and upserts them
' into the local SQL Server database. Each of the three sync routines follows the same steps. It
' reads its own last sync date from the modulename table and posts it as JSON with the branch
' name. It then turns the result array into DataMember objects and writes each one in its own
' transaction, reporting progress through BackgroundWorker1. NewCommand binds values to @p0, @p1
' and so on by position, so every SQL text here numbers its placeholders in the order its values
' are passed. A routine moves its stored sync date to today only when every row in the batch was
' written, and errors go to Errlog text files instead of being thrown.
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json.Linq


Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal, e.g. it's
    ''' becomes it''s.
    ''' </summary>
    Private Shared Function SqlEscape(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    Private Shared Function NewCommand(ByVal sql As String, ByVal trns As SqlTransaction, ByVal ParamArray values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, trns.Connection, trns)
        For n As Integer = 0 To values.Length - 1
            Dim v As Object = values(n)
            If v Is Nothing Then v = ""
            cmd.Parameters.AddWithValue("@p" & n.ToString(), v)
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' Syncs master rows with slcd HC. It fetches the rows sent since the stored LastSyncDtHSN date
    ''' and updates or inserts each one, matching on altercode plus the three tax columns.
    ''' </summary>
    Private Sub WS_GetHSN()
        Dim lFailed As Boolean
        Dim trns As SqlTransaction
        Dim dt As New DataTable
        Dim i As Integer = 1
        Dim dtSync As Date
        Dim Stp As String = "HC"
        Application.DoEvents()
        TimerAPI.Interval = mInterval

        Try


            ' When the check reports no connection, the whole sync is skipped. An exception from
            ' the check itself is only logged, and the sync carries on.
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
            ' The log file name carries the current mStatusCode, which still holds the status of
            ' whatever request ran last; a 500 gives Errlog_WSHSN_500.txt.
            CreateTextFile("Errlog_WSHSN_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try
            Dim rsG As SqlDataReader
            rsG = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtHSN'")
            If rsG.HasRows = True Then
                rsG.Read()
                ' Formatting to dd-MMM-yyyy and converting back to Date drops any time part of the
                ' stored value. With no row, a fixed start date is used, so the first run asks for
                ' everything since then.
                dtSync = Format(rsG.Item("Dt1"), "dd-MMM-yyyy")
            Else
                dtSync = "01-Apr-2016"
            End If
            rsG.Close()

            ' The JSON body with the lSuppName, lDate and lSlcd keys is built by plain string
            ' concatenation.
            Dim gData As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(dtSync, "dd-MMM-yyyy") & """,""lSlcd"":""" & Stp & """}"

            mStrResponse = methodRequest(mUrlWSGetMaster,
                              gData, "POST")

            ' A status error ends the sync with the response body logged. The stored sync date is
            ' left untouched, so the next run asks again from the same date.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_WSHSN_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("WSMasterResult")
            ' The raw text is dropped once parsed. Because "" is not Nothing, the IsNot Nothing
            ' test below still passes, so the batch goes ahead on array length and status alone.
            mStrResponse = ""

            If mStrResponse IsNot Nothing And
                        mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then

                ' Json.NET maps each array element onto DataMember.Master by matching property
                ' names.
                Dim datalist As IList(Of DataMember.Master) = mjArr.ToObject(Of IList(Of DataMember.Master))()

                ' This first report passes the record count itself as the progress value, before
                ' the per-record percentages follow.
                BackgroundWorker1.ReportProgress(mjArr.Count)

                mjobj = Nothing
                mjArr = Nothing

                For Each Master As DataMember.Master In datalist

                    ' The / operator divides in floating point. With 3 records the reports are
                    ' 33.3, 66.7 and 100, which become 33, 67 and 100 as Integers; i starts at 1,
                    ' so the last record reports 100.
                    BackgroundWorker1.ReportProgress(100 / datalist.Count * i)
                    Dim rs As SqlDataReader
                    Try
                        ' BeginTransaction needs an open connection, so a connection closed by an
                        ' earlier failure is reopened here for each record.
                        If db.State = ConnectionState.Closed Then
                            Connect()
                        End If

                        ' Each record gets its own transaction, so a failure rolls back only that
                        ' record and the loop moves on to the next.
                        trns = db.BeginTransaction
                        Dim cmd As SqlCommand
                        ' The existence check is keyed on altercode and on IGST, CGST and SGST
                        ' within slcd HC. The same altercode with different tax values is
                        ' therefore treated as a new row and inserted. The with (nolock) hint
                        ' reads without waiting on other writers' locks.
                        rs = NewCommand("select * from master with (nolock) where altercode=@p0 and IGST=@p1 and CGST=@p2 and SGST=@p3 and slcd in('" & Stp & "') ", trns, Master.Altercode, Master.IGST, Master.CGST, Master.SGST).ExecuteReader()
                        If rs.HasRows = True Then

                            ' HOcode takes the service's Code, while the local Code column is left
                            ' as it is. SyncTag is cleared on every update.
                            mStrsql = "update Master set Name = @p0,Address=@p1,Address1=@p2,Address2=@p3,Mobile=@p4,Email=@p5,Status=@p6,TrimName=@p7,Telephone=@p8,Telephone1=@p9,Transport=@p10,LockDate=@p11,Under=@p12,BranchCode=@p13,mastertype=@p14,HOcode=@p15,MonthlyTarget=@p16,Commission=@p17,FldDec1=@p18,FldDec2=@p19,SyncTag='' where altercode = @p20 and IGST=@p21 and CGST=@p22 and SGST=@p23 and slcd in('" & Stp & "') "
                            cmd = NewCommand(mStrsql, trns, Master.Name, Master.Address, Master.Address1, Master.Address2, Master.Mobile, Master.Email, Master.Status, Master.TrimName, Master.Telephone, Master.Telephone1, Master.Transport, Master.LockDate, Master.Under, Master.BranchCode, Master.MasterType, Master.Code, Master.MonthlyTarget, Master.Commission, Master.FldDec1, Master.FldDec2, Master.Altercode, Master.IGST, Master.CGST, Master.SGST)
                        Else

                            ' The new local code is one above the current maximum, read inside the
                            ' same transaction. A maximum of 57 gives 58, and an empty table gives
                            ' 1 through isnull.
                            Dim mCode As Long = gda.GetRecordsCount("select isnull(max(code),0) + 1 from master", trns)
                            ' The insert takes slcd from the record, whereas the lookup above
                            ' filters on HC. A later run finds this row as existing only when the
                            ' service sent HC.
                            mStrsql = "Insert into Master (Code,Name,Altercode,Slcd,Address,Address1,Address2,Mobile,Email,Status,TrimName,Telephone,Telephone1,Transport,LockDate,Under,HOcode,BranchCode,mastertype,MonthlyTarget,Commission,FldDec1,FldDec2,IGST,CGST,SGST) values( @p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12,@p13,@p14,@p15,@p16,@p17,@p18,@p19,@p20,@p21,@p22,@p23,@p24,@p25)"
                            cmd = NewCommand(mStrsql, trns, mCode, Master.Name, Master.Altercode, Master.Slcd, Master.Address, Master.Address1, Master.Address2, Master.Mobile, Master.Email, Master.Status, Master.TrimName, Master.Telephone, Master.Telephone1, Master.Transport, Master.LockDate, Master.Under, Master.Code, Master.BranchCode, Master.MasterType, Master.MonthlyTarget, Master.Commission, Master.FldDec1, Master.FldDec2, Master.IGST, Master.CGST, Master.SGST)
                        End If
                        ' The reader must be closed before ExecuteNonQuery, because a
                        ' SqlConnection without MARS cannot run another command while a reader on
                        ' it is open.
                        rs.Close()
                        cmd.ExecuteNonQuery()
                        trns.Commit()

                    Catch ex As Exception
                        ' lFailed keeps the sync date unchanged after the loop, so the whole batch
                        ' is requested again next run. Records already committed are then matched
                        ' and updated rather than inserted twice.
                        lFailed = True
                        If rs IsNot Nothing Then rs.Close()
                        If Not IsDBNull(trns) Then
                            If trns IsNot Nothing AndAlso trns.Connection IsNot Nothing Then trns.Rollback()
                            ' The logged SQL is the last text built, with its @p placeholders and
                            ' not the values.
                            CreateTextFile("Errlog_WSHSN_" & mStatusCode.ToString & ".txt", mStrsql & vbCrLf + ex.Message)
                        End If
                    End Try


                    i = i + 1
                Next

                ' The new sync date is written after the loop only when no record failed, so a
                ' failed one is asked for again. It is today's date, so the next run asks only for
                ' records from today on.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtHSN'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtHSN','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If

            End If
        Catch ex As Exception
            ' A failure outside the per-record handler, such as a parse error or a missing result
            ' key, abandons the rest of the batch and leaves the sync date as it was.
            CreateTextFile("Errlog_WSHSN_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the same flow as WS_GetHSN for slcd IC, with its own LastSyncDtIC date and log file. A
    ''' row is matched on altercode alone, and the tax columns are neither compared nor written.
    ''' </summary>
    Private Sub WS_GetIC()
        Dim lFailed As Boolean
        Dim trns As SqlTransaction
        Dim dt As New DataTable
        Dim i As Integer = 1
        Dim dtSync As Date
        Dim Stp As String = "IC"
        Application.DoEvents()
        TimerAPI.Interval = mInterval

        Try


            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_WSIC_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try
            Dim rsG As SqlDataReader
            rsG = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtIC'")
            If rsG.HasRows = True Then
                rsG.Read()
                dtSync = Format(rsG.Item("Dt1"), "dd-MMM-yyyy")
            Else
                dtSync = "01-Apr-2016"
            End If
            rsG.Close()

            Dim gData As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(dtSync, "dd-MMM-yyyy") & """,""lSlcd"":""" & Stp & """}"

            mStrResponse = methodRequest(mUrlWSGetMaster,
                              gData, "POST")

            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_WSIC_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("WSMasterResult")
            ' As in WS_GetHSN, the response is cleared once parsed, and the IsNot Nothing test
            ' below still holds.
            mStrResponse = ""

            If mStrResponse IsNot Nothing And
                        mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then

                Dim datalist As IList(Of DataMember.Master) = mjArr.ToObject(Of IList(Of DataMember.Master))()

                BackgroundWorker1.ReportProgress(mjArr.Count)

                mjobj = Nothing
                mjArr = Nothing

                For Each Master As DataMember.Master In datalist

                    BackgroundWorker1.ReportProgress(100 / datalist.Count * i)
                    Dim rs As SqlDataReader
                    Try
                        If db.State = ConnectionState.Closed Then
                            Connect()
                        End If

                        trns = db.BeginTransaction
                        Dim cmd As SqlCommand
                        ' The lookup ignores IGST, CGST and SGST, so a service row updates any
                        ' local IC row with the same altercode.
                        rs = NewCommand("select * from master with (nolock) where altercode=@p0 and slcd in('" & Stp & "') ", trns, Master.Altercode).ExecuteReader()
                        If rs.HasRows = True Then

                            mStrsql = "update Master set Name = @p0,Address=@p1,Address1=@p2,Address2=@p3,Mobile=@p4,Email=@p5,Status=@p6,TrimName=@p7,Telephone=@p8,Telephone1=@p9,Transport=@p10,LockDate=@p11,Under=@p12,BranchCode=@p13,mastertype=@p14,HOcode=@p15,MonthlyTarget=@p16,Commission=@p17,FldDec1=@p18,FldDec2=@p19,SyncTag='' where altercode = @p20 and slcd in('" & Stp & "') "
                            cmd = NewCommand(mStrsql, trns, Master.Name, Master.Address, Master.Address1, Master.Address2, Master.Mobile, Master.Email, Master.Status, Master.TrimName, Master.Telephone, Master.Telephone1, Master.Transport, Master.LockDate, Master.Under, Master.BranchCode, Master.MasterType, Master.Code, Master.MonthlyTarget, Master.Commission, Master.FldDec1, Master.FldDec2, Master.Altercode)
                        Else

                            ' The same max-plus-one rule applies, read inside this record's
                            ' transaction, so an empty table starts at 1.
                            Dim mCode As Long = gda.GetRecordsCount("select isnull(max(code),0) + 1 from master", trns)

                            mStrsql = "Insert into Master (Code,Name,Altercode,Slcd,Address,Address1,Address2,Mobile,Email,Status,TrimName,Telephone,Telephone1,Transport,LockDate,Under,HOcode,BranchCode,mastertype,MonthlyTarget,Commission,FldDec1,FldDec2) values( @p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12,@p13,@p14,@p15,@p16,@p17,@p18,@p19,@p20,@p21,@p22)"
                            cmd = NewCommand(mStrsql, trns, mCode, Master.Name, Master.Altercode, Master.Slcd, Master.Address, Master.Address1, Master.Address2, Master.Mobile, Master.Email, Master.Status, Master.TrimName, Master.Telephone, Master.Telephone1, Master.Transport, Master.LockDate, Master.Under, Master.Code, Master.BranchCode, Master.MasterType, Master.MonthlyTarget, Master.Commission, Master.FldDec1, Master.FldDec2)
                        End If
                        rs.Close()
                        cmd.ExecuteNonQuery()
                        trns.Commit()

                    Catch ex As Exception
                        lFailed = True
                        If rs IsNot Nothing Then rs.Close()
                        If Not IsDBNull(trns) Then
                            If trns IsNot Nothing AndAlso trns.Connection IsNot Nothing Then trns.Rollback()
                            CreateTextFile("Errlog_WSIC_" & mStatusCode.ToString & ".txt", mStrsql & vbCrLf + ex.Message)
                        End If
                    End Try


                    i = i + 1
                Next

                ' As with HSN, the stored date moves to today only when every record in the batch
                ' was written.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtIC'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtIC','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If

            End If
        Catch ex As Exception
            CreateTextFile("Errlog_WSIC_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Syncs company groups from their own endpoint. Unlike master rows, the service's Code is the
    ''' local key, so no code is generated and the body carries no lSlcd.
    ''' </summary>
    Private Sub WS_GetCompanyGrp()
        Dim lFailed As Boolean
        Dim trns As SqlTransaction
        Dim i As Integer = 1

        Application.DoEvents()
        TimerAPI.Interval = mInterval

        Try


            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_WS_CompanyGrp_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try
            Dim rsG As SqlDataReader
            Dim dtSync As Date
            rsG = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtCompGrp'")
            If rsG.HasRows = True Then
                rsG.Read()
                dtSync = Format(rsG.Item("Dt1"), "dd-MMM-yyyy")
            Else
                dtSync = "01-Apr-2016"
            End If
            rsG.Close()

            Dim gData As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(dtSync, "dd-MMM-yyyy") & """}"

            ' The body has only the lSuppName and lDate keys, and the reply is read from
            ' WSCompanyGrpResult.
            mStrResponse = methodRequest(mUrlWSGetCompanyGrp, gData, "POST")

            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_WS_CompanyGrp_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("WSCompanyGrpResult")


            If mStrResponse IsNot Nothing And
                        mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                ' Progress is reported before the array is mapped, so the count is shown even if
                ' mapping then fails.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                Dim datalist As IList(Of DataMember.CompanyGrp) = mjArr.ToObject(Of IList(Of DataMember.CompanyGrp))()

                mjobj = Nothing
                mjArr = Nothing

                For Each Master As DataMember.CompanyGrp In datalist

                    BackgroundWorker1.ReportProgress(100 / datalist.Count * i)
                    Dim rs As SqlDataReader
                    Try
                        If db.State = ConnectionState.Closed Then
                            Connect()
                        End If

                        trns = db.BeginTransaction
                        Dim cmd As SqlCommand
                        ' The match is on code alone, with no slcd or tax filter.
                        rs = NewCommand("select * from companygroup with (nolock) where code=@p0", trns, Master.Code).ExecuteReader()
                        If rs.HasRows = True Then

                            ' Code is not rewritten because it is the match key. Altercode,
                            ' Trimname and Weblogin follow the service, and SyncTag is cleared.
                            mStrsql = "update companygroup set Name = @p0,Altercode=@p1,Trimname=@p2,Weblogin=@p3,SyncTag='' where code=@p4"
                            cmd = NewCommand(mStrsql, trns, Master.Name, Master.Altercode, Master.TrimName, Master.Weblogin, Master.Code)
                        Else

                            ' The service's Code is inserted as is. Because the lookup above found
                            ' no row with that code, the insert does not repeat an existing key.
                            mStrsql = "Insert into companygroup (Code,Name,TrimName,Altercode,Weblogin) values( @p0,@p1,@p2,@p3,@p4)"
                            cmd = NewCommand(mStrsql, trns, Master.Code, Master.Name, Master.TrimName, Master.Altercode, Master.Weblogin)
                        End If
                        rs.Close()
                        cmd.ExecuteNonQuery()
                        trns.Commit()

                    Catch ex As Exception
                        lFailed = True
                        If rs IsNot Nothing Then rs.Close()
                        If Not IsDBNull(trns) Then
                            If trns IsNot Nothing AndAlso trns.Connection IsNot Nothing Then trns.Rollback()
                            CreateTextFile("Errlog_WS_CompanyGrp_" & mStatusCode.ToString & ".txt", mStrsql & vbCrLf + ex.Message)
                        End If
                    End Try


                    i = i + 1
                Next
                ' LastSyncDtCompGrp moves to today only if every group in the batch was written;
                ' otherwise the same date is sent again next run.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtCompGrp'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtCompGrp','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If

            End If
        Catch ex As Exception
            CreateTextFile("Errlog_WS_CompanyGrp_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub
End Class
