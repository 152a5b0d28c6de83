' Pulls company and salt master records from a web service into the local Company and salt tables,
' using two routines that follow the same steps. Each routine reads its last sync date from
' ModuleName, posts the branch name and that date as JSON, and turns the named result array into
' DataMember objects. It then writes each record in its own transaction, updating or inserting
' according to whether the code already exists. Progress is reported through BackgroundWorker1.
' Both routines use the form's shared response, JSON, SQL text and status fields, so overlapping
' calls would overwrite each other's values.
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json


Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Doubles every single quote so the text can sit inside a quoted SQL literal; for example it's
    ''' becomes it''s.
    ''' </summary>
    Private Shared Function SqlQuote(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

#Region "Get_Company"
    ''' <summary>
    ''' Syncs companies changed since the stored LastSyncDtCompany date. A failing record is logged
    ''' and sets lFailed, which keeps the date unchanged so the next run asks from the same date
    ''' again. Any other exception is logged and ends the run.
    ''' </summary>
    Private Sub RET_GetCompany()
        Dim lFailed As Boolean

        Dim lngcntr As Integer = 1
        Application.DoEvents()
        TimerAPI.Interval = mInterval

        Try
            ' An exception from the connectivity check is only logged, and the sync then carries
            ' on. Only a False result ends the run here.
            If CheckForInternetConnection() = False Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_RETCompany_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try

            Dim trns As SqlTransaction
            Dim mdrd As SqlDataReader

            Dim lDate As Date

            mdrd = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtCompany'")
            If mdrd.HasRows Then
                mdrd.Read()
                ' Dt1 is formatted without its time and converted back to a Date, so only the day
                ' part is sent. With no stored row, the fixed start date on the other branch is
                ' used instead.
                lDate = Format(mdrd("Dt1"), "dd-MMM-yyyy")
            Else
                lDate = "01-Apr-2016"
            End If
            mdrd.Close()

            ' The body is built by string concatenation, with the date always in dd-MMM-yyyy form.
            Dim mStrBody As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(lDate, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlWSGetCompany, mStrBody, "POST")

            ' On an error status, the raw response is written to a log named with the status code,
            ' such as Errlog_RETCompany_500.txt, and nothing is synced.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_RETCompany_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("WSCompanyResult")
            ' Clearing the response leaves it an empty string rather than Nothing, so the test
            ' below rests on the array count and the status code.
            mStrResponse = ""

            ' Records are written only for a non-empty array and a 2xx status. An empty array also
            ' leaves the sync date as it was.
            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                ' This first report passes the record count itself, before the per-record
                ' percentages.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                Dim dtcompany As IList(Of DataMember.Company) = mjArr.ToObject(Of IList(Of DataMember.Company))()
                mjobj = Nothing
                mjArr = Nothing

                For Each rowvar As DataMember.Company In dtcompany
                    ' The value is 100 divided by the count, times the position, converted to
                    ' Integer. With 3 records it reports 33, 67 and 100.
                    BackgroundWorker1.ReportProgress(100 / dtcompany.Count * lngcntr)

                    Try
                        ' The transaction is begun on db, so a closed connection is reopened
                        ' first.
                        If db.State = ConnectionState.Closed Then Connect()

                        trns = db.BeginTransaction
                        ' The existence of the code decides the statement. An existing row has
                        ' every column overwritten and SyncTag cleared, while a new row is
                        ' inserted with the SyncTag the service sent.
                        mdrd = gda.GetRecords("select * from company with (nolock) where code=" & rowvar.Code, trns)
                        If mdrd.HasRows Then
                            mStrsql = "update Company set Name = '" & SqlQuote(rowvar.Name) & "',Altercode='" & SqlQuote(rowvar.Altercode) & "',Shortname='" & SqlQuote(rowvar.Shortname) & "',Address='" & SqlQuote(rowvar.Address) & _
                                            "',Address1='" & SqlQuote(rowvar.Address1) & "',Address2='" & SqlQuote(rowvar.Address2) & "',Telephone='" & SqlQuote(rowvar.Telephone) & _
                                            "',Telephone1='" & SqlQuote(rowvar.Telephone1) & "',Ptax=" & rowvar.Ptax & ",Psc=" & rowvar.Psc & _
                                            ",ContactPerson1='" & SqlQuote(rowvar.ContactPerson1) & "',ContactPerson2='" & SqlQuote(rowvar.ContactPerson2) & "',Contact1Mobile='" & SqlQuote(rowvar.Contact1Mobile) & _
                                            "',Contact2Mobile='" & SqlQuote(rowvar.Contact2Mobile) & "',Email='" & SqlQuote(rowvar.Email) & "',Status='" & SqlQuote(rowvar.Status) & _
                                            "',Expiry='" & SqlQuote(rowvar.Expiry) & "',dori='" & SqlQuote(rowvar.Dori) & "',Generic='" & SqlQuote(rowvar.Generic) & "',SCDis='" & SqlQuote(rowvar.SCDis) & _
                                            "',Ssc=" & rowvar.Ssc & ",Stax=" & rowvar.Stax & ",addsc='" & SqlQuote(rowvar.Addsc) & _
                                            "',Trimname='" & SqlQuote(rowvar.TrimName) & "',InvPrintOrder=" & rowvar.InvPrintOrder & ",FDisP=" & rowvar.FDisP & ",VAT=" & rowvar.VAT & ",Inclusive='" & SqlQuote(rowvar.Inclusive) & _
                                            "',SaleDisOnTR='" & SqlQuote(rowvar.SaleDisOnTR) & "',SeriesLock='" & SqlQuote(rowvar.SeriesLock) & "',BrExpLock=" & rowvar.BrExpLock & _
                                            ",mTag='" & SqlQuote(rowvar.MTag) & "',MinGP=" & rowvar.MinGP & ",RateDiffCNdt='" & SqlQuote(rowvar.RateDiffCNdt) & "',PwdProtect='" & SqlQuote(rowvar.PwdProtect) & "',LockAIOCD='" & SqlQuote(rowvar.LockAIOCD) & "',LockIMS='" & SqlQuote(rowvar.LockIMS) & _
                                            "',Dis=" & rowvar.Dis & ",DisFM='" & SqlQuote(rowvar.DisFM) & "',CompGroup=" & rowvar.CompGroup & ",LockBilling='" & SqlQuote(rowvar.LockBilling) & "'" & ",Gdn=" & rowvar.Gdn & ",Website='" & SqlQuote(rowvar.Website) & "'" & _
                                            ",SyncIdMod=" & rowvar.SyncIdMod & ",SyncNo=" & rowvar.SyncNo & ",SyncTag=''" _
                                           & " where Code=" & rowvar.Code
                        Else
                            mStrsql = "Insert into Company (code,Altercode,name,Shortname,Address,Address1,Address2,Telephone,Telephone1,Ptax,Psc,ContactPerson1,ContactPerson2,Contact1Mobile,Contact2Mobile,Email,Status,Expiry,dori,Generic,SCDis,Ssc,Stax,addsc,TrimName,InvPrintOrder,FDisP,VAT,Inclusive,SaleDisOnTR,SeriesLock,BrExpLock,mTag,MinGP,SyncTag,RateDiffCNdt,PwdProtect,LockAIOCD,LockIMS,Dis,DisFM,CompGroup,LockBilling,Gdn,Website,SyncIdMod,SyncNo) values( " & rowvar.Code & ",'" & SqlQuote(rowvar.Altercode) & "','" & SqlQuote(rowvar.Name) & "','" & SqlQuote(rowvar.Shortname) & "','" & SqlQuote(rowvar.Address) & "','" & SqlQuote(rowvar.Address1) & "','" & SqlQuote(rowvar.Address2) & "','" & SqlQuote(rowvar.Telephone) & "','" & SqlQuote(rowvar.Telephone1) & "'," & rowvar.Ptax & "," & rowvar.Psc & ",'" & SqlQuote(rowvar.ContactPerson1) & "','" & SqlQuote(rowvar.ContactPerson2) & "','" & SqlQuote(rowvar.Contact1Mobile) & "','" & SqlQuote(rowvar.Contact2Mobile) & "','" & SqlQuote(rowvar.Email) & "','" & SqlQuote(rowvar.Status) & "','" & SqlQuote(rowvar.Expiry) & "','" & SqlQuote(rowvar.Dori) & "','" & SqlQuote(rowvar.Generic) & "','" & SqlQuote(rowvar.SCDis) & "'," & rowvar.Ssc & "," & rowvar.Stax & ",'" & SqlQuote(rowvar.Addsc) & "','" & SqlQuote(rowvar.TrimName) & "'," & rowvar.InvPrintOrder & "," & rowvar.FDisP & "," & rowvar.VAT & ",'" & SqlQuote(rowvar.Inclusive) & "','" & SqlQuote(rowvar.SaleDisOnTR) & "','" & SqlQuote(rowvar.SeriesLock) & "'," & rowvar.BrExpLock & ",'" & SqlQuote(rowvar.MTag) & "'," & rowvar.MinGP & ",'" & SqlQuote(rowvar.SyncTag) & "','" & SqlQuote(rowvar.RateDiffCNdt) & "','" & SqlQuote(rowvar.PwdProtect) & "','" & SqlQuote(rowvar.LockAIOCD) & "','" & SqlQuote(rowvar.LockIMS) & "'," & rowvar.Dis & ",'" & SqlQuote(rowvar.DisFM) & "'," & rowvar.CompGroup & ",'" & SqlQuote(rowvar.LockBilling) & "'," & rowvar.Gdn & ",'" & SqlQuote(rowvar.Website) & "'," & rowvar.SyncIdMod & "," & rowvar.SyncNo & ")"
                        End If
                        ' The reader is closed before the write because SQL Server allows one open
                        ' reader per connection unless MARS is enabled, and the write uses the
                        ' same transaction.
                        mdrd.Close()

                        gda.InsertUpdateDeleteRecord(mStrsql, trns, 0)
                        ' Each record commits on its own, so rows committed earlier stay even if a
                        ' later record fails.
                        trns.Commit()
                    Catch ex As Exception
                        lFailed = True
                        If IsDBNull(trns) = False Then
                            ' SqlTransaction.Connection is Nothing once the transaction has
                            ' committed or rolled back. A transaction left over from an earlier
                            ' committed record is therefore not rolled back again.
                            If trns IsNot Nothing AndAlso trns.Connection IsNot Nothing Then trns.Rollback()
                            CreateTextFile("Errlog_RETCompany_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                    ' The counter also advances for failed records, so progress keeps moving.
                    lngcntr += 1

                Next

                ' These run outside any record transaction and after the loop, and only when no
                ' record failed, so a failed one is asked for again. Delete then insert keeps one
                ' row for the caption, holding today's date without a time.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtCompany'", 0)
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtCompany','" & Format(Now, "dd-MMM-yyyy") & "')", 0)
                End If

            End If

        Catch ex As Exception
            ' Parsing, request and conversion errors end up here after logging, and the sync date
            ' is not advanced.
            CreateTextFile("Errlog_RETCompany_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

    End Sub
#End Region

#Region "Get_Salt"

    ''' <summary>
    ''' Same flow as the company sync, but against the salt table, the LastSyncDtSalt date and the
    ''' WSSaltResult array, with a smaller column set. Errors are logged to Errlog_RETSalt_ files.
    ''' </summary>
    Private Sub RET_GetSalt()
        Dim lFailed As Boolean

        Dim lngcntr As Integer = 1
        Application.DoEvents()
        TimerAPI.Interval = mInterval

        Try
            ' An exception here is logged and the run continues. Only a False result stops it.
            If CheckForInternetConnection() = False Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_RETSalt_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try

            Dim trns As SqlTransaction
            Dim mdrd As SqlDataReader

            Dim lDate As Date

            mdrd = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtSalt'")
            If mdrd.HasRows Then
                mdrd.Read()
                ' Only the day part of the stored date is kept. Without a row, the fixed start
                ' date is used.
                lDate = Format(mdrd("Dt1"), "dd-MMM-yyyy")
            Else
                lDate = "01-Apr-2016"
            End If
            mdrd.Close()

            Dim mStrBody As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(lDate, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlWSGetSalt, mStrBody, "POST")

            ' An error status writes the response to the salt log for that status and skips the
            ' writes.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_RETSalt_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("WSSaltResult")
            mStrResponse = ""

            ' Salt rows are written only for a non-empty array and a 2xx status.
            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                BackgroundWorker1.ReportProgress(mjArr.Count)
                Dim dtsalt As IList(Of DataMember.Salt) = mjArr.ToObject(Of IList(Of DataMember.Salt))()
                mjobj = Nothing
                mjArr = Nothing

                For Each rowvar As DataMember.Salt In dtsalt
                    ' The percentage is computed as for companies; with 4 salts it reports 25, 50,
                    ' 75 and 100.
                    BackgroundWorker1.ReportProgress(100 / dtsalt.Count * lngcntr)

                    Try
                        If db.State = ConnectionState.Closed Then Connect()

                        trns = db.BeginTransaction
                        ' An existing code is updated with SyncTag cleared. A new code is inserted
                        ' without a SyncTag column, so that column gets whatever the table
                        ' supplies for an omitted column.
                        mdrd = gda.GetRecords("select * from salt with (nolock) where code=" & rowvar.Code, trns)
                        If mdrd.HasRows Then
                            mStrsql = "update salt set Name = '" & SqlQuote(rowvar.Name) & "',Altercode = '" & SqlQuote(rowvar.Altercode) & "'" & ",Trimname='" & SqlQuote(rowvar.TrimName) & "',PresReq='" & SqlQuote(rowvar.PresReq) &
                                      "',status='" & SqlQuote(rowvar.Status) & "',SaltType='" & SqlQuote(rowvar.SaltType) & "',Flag='" & SqlQuote(rowvar.Flag) & "',SyncTag=''" _
                                        & " where code=" & rowvar.Code
                        Else
                            mStrsql = "Insert into salt (Code,Name,Altercode,TrimName,PresReq,Status,SaltType,Flag) values( " & rowvar.Code & ",'" & SqlQuote(rowvar.Name) & "','" & SqlQuote(rowvar.Altercode) & "','" & SqlQuote(rowvar.TrimName) & "','" & SqlQuote(rowvar.PresReq) & "','" & SqlQuote(rowvar.Status) & "','" & SqlQuote(rowvar.SaltType) & "','" & SqlQuote(rowvar.Flag) & "')"
                        End If
                        ' The reader must be closed before the write on the same connection and
                        ' transaction.
                        mdrd.Close()

                        gda.InsertUpdateDeleteRecord(mStrsql, trns, 0)
                        ' Each salt commits separately, so a later failure leaves the earlier rows
                        ' in place.
                        trns.Commit()
                    Catch ex As Exception
                        lFailed = True
                        If IsDBNull(trns) = False Then
                            ' The rollback runs only while the transaction is still attached to
                            ' its connection. The error is logged under the salt log name.
                            If trns IsNot Nothing AndAlso trns.Connection IsNot Nothing Then trns.Rollback()
                            CreateTextFile("Errlog_RETSalt_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                    lngcntr += 1

                Next

                ' This advances the date only when no salt failed and was rolled back.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtSalt'", 0)
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtSalt','" & Format(Now, "dd-MMM-yyyy") & "')", 0)
                End If

            End If

        Catch ex As Exception
            ' Errors outside the per-record loop are logged here, and LastSyncDtSalt keeps its old
            ' value.
            CreateTextFile("Errlog_RETSalt_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

    End Sub

#End Region

End Class
