Imports System.IO.StringWriter
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Companies are matched and inserted under their head-office Code, which DS_GetItem writes
    ''' into item.Compcode. Each record runs in its own transaction, and the sync date is stored
    ''' after the whole batch.
    ''' </summary>
    Private Sub DS_GetCompany()
        ' Set by any row's Catch. While it is True, the stored sync date is not moved forward, so
        ' the next run asks again from the earlier date.
        Dim lFailed As Boolean

        Dim mdt As New DataTable
        Dim gTrans As SqlClient.SqlTransaction
        Dim mDr As SqlClient.SqlDataReader
        Dim liCnt As Integer
        Dim mFilterDt As Date
        ' These are the 46 column names shared by the update and the insert. Position n maps to
        ' parameter @p(n+1), so SyncTag, the last name, is bound as @p46.
        Dim lCols() As String = Split("Altercode,Name,Shortname,Address,Address1,Address2,Telephone,Telephone1,Ptax,Psc,ContactPerson1,ContactPerson2,Contact1Mobile,Contact2Mobile,Email,Status,Expiry,Dori,Generic,SCDis,Ssc,Stax,Addsc,TrimName,InvPrintOrder,FDisP,VAT,Inclusive,SaleDisOnTR,SeriesLock,BrExpLock,MTag,MinGP,RateDiffCNdt,PwdProtect,LockAIOCD,LockIMS,Dis,DisFM,CompGroup,LockBilling,Gdn,Website,SyncIdMod,SyncNo,SyncTag", ",")
        ' Rows are counted from 1 so that the last row's progress works out to exactly 100.
        liCnt = 1

        Application.DoEvents()
        ' Each pass resets the timer to mInterval before doing any other work.
        TimerAPI.Interval = mInterval
        Try
            ' With no connection the method returns at once. If the check itself throws, the error
            ' is logged and the sync carries on into the request below.
            If CheckForInternetConnection() = False Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_DSCompany_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try

            ' The last successful sync day is kept as a modulename row under the caption
            ' LastSyncDtCompany.
            mDr = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtCompany'")
            If mDr.HasRows Then
                mDr.Read()
                ' Formatting to text and assigning back to a Date keeps only the day, so a stored
                ' value that has a time part is sent as midnight of that day.
                mFilterDt = Format(mDr("Dt1"), "dd-MMM-yyyy")
            Else
                mFilterDt = "01-Apr-2016"
            End If

            mDr.Close()
            ' The request body carries this branch name and the filter date in dd-MMM-yyyy form.
            Dim mjSON As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(mFilterDt, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlDSGetCompany, mjSON, "POST")
            ' When CheckStatusErr reports an error, the raw response goes to the log named with
            ' the status code, and nothing is stored.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_DSCompany_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            ' The length of this array drives both the row loop and the progress percentages.
            mjArr = mjobj.GetValue("DS_getcompanyResult")

            ' An empty array, or a status outside 2xx, writes nothing and leaves LastSyncDtCompany
            ' as it was.
            If Not (mStrResponse Is Nothing) And (mjArr.Count) > 0 And (mStatusCode >= 200) And (mStatusCode < 300) Then
                ' The first report carries the row count rather than a percentage.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                ' JSON property names become DataTable columns, which is why each lCols name is
                ' checked with Columns.Contains below.
                mdt = JsonConvert.DeserializeObject(Of DataTable)(mjArr.ToString())
                For Each row As DataRow In mdt.Rows
                    ' With 8 rows, 100 / 8 = 12.5, and the conversion to Integer rounds to even,
                    ' giving 12 for the first row and 100 for the eighth.
                    BackgroundWorker1.ReportProgress((100 / mjArr.Count) * liCnt)

                    Try
                        ' The shared connection is reopened for each row if it has closed. Each
                        ' company gets its own transaction, so a failure rolls back only that
                        ' company.
                        If db.State = ConnectionState.Closed Then Connect()
                        gTrans = db.BeginTransaction
                        ' @p0 is the Code, @p1 on the columns of lCols in their order.
                        Dim lValues(lCols.Length) As Object
                        ' The array's upper bound is lCols.Length, so it holds 47 slots: slot 0
                        ' for Code and slots 1 to 46 for the columns.
                        lValues(0) = row("Code")
                        For n As Integer = 0 To lCols.Length - 1
                            ' A column absent from the response is passed as Nothing, so the
                            ' update and the insert still carry all 46 column parameters.
                            lValues(n + 1) = If(mdt.Columns.Contains(lCols(n)), row(lCols(n)), Nothing)
                        Next
                        ' Only @p0 is passed to this existence check on Code, which runs inside
                        ' the row's transaction.
                        If NewCommand("select count(*) from company with (nolock) where code=@p0", gTrans, lValues(0)).ExecuteScalar() > 0 Then
                            ' An update clears SyncTag, as RET_GetCompany does.
                            lValues(lCols.Length) = ""
                            ' The lambda's index n yields Altercode=@p1, Name=@p2 and so on
                            ' through SyncTag=@p46, keeping names and parameter numbers aligned in
                            ' lCols order.
                            mStrsql = "update Company set " & String.Join(",", lCols.Select(Function(c, n) c & "=@p" & (n + 1))) & " where Code=@p0"
                        Else
                            ' The insert takes Code from @p0, so the local Code equals the one the
                            ' service sent. SyncTag keeps the incoming value, since only the
                            ' update branch clears it.
                            mStrsql = "Insert into Company (Code," & String.Join(",", lCols) & ") values(@p0," & String.Join(",", lCols.Select(Function(c, n) "@p" & (n + 1))) & ")"
                        End If
                        NewCommand(mStrsql, gTrans, lValues).ExecuteNonQuery()
                        gTrans.Commit()

                    Catch ex As Exception
                        ' A failed company is logged and skipped, and the loop continues with the
                        ' next row.
                        lFailed = True
                        If IsDBNull(gTrans) = False Then
                            ' A transaction that has already committed or rolled back reports
                            ' Connection as Nothing, so Rollback is only called on one that is
                            ' still open.
                            If gTrans IsNot Nothing AndAlso gTrans.Connection IsNot Nothing Then gTrans.Rollback()
                            CreateTextFile("Errlog_DSCompany_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                    liCnt += 1
                Next
                ' The date is replaced by a delete followed by an insert, outside any transaction.
                ' It records today's day, so the next run asks from the start of today.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtCompany'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtCompany','" & Format(Now(), "dd-MMM-yyyy") & "')")
                End If
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_DSCompany_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each record is updated or inserted in its own transaction, and the sync date is stored only
    ''' after the whole batch has been processed.
    ''' </summary>
    Private Sub DS_GetMasters()
        Dim lFailed As Boolean

        Dim mdt As New DataTable
        Dim gTrans As SqlClient.SqlTransaction
        Dim mDr As SqlClient.SqlDataReader
        ' Holds the new local Code for a master row that has to be inserted.
        Dim mVal As Long
        Dim liCnt As Integer
        Dim mFilterDt As Date
        liCnt = 1

        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If CheckForInternetConnection() = False Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_DSMaster_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try

            mDr = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtMaster'")
            If mDr.HasRows Then
                mDr.Read()
                ' As in DS_GetCompany, the round trip through text drops any time part.
                mFilterDt = Format(mDr("Dt1"), "dd-MMM-yyyy")
            Else
                ' With no stored sync date, this fixed start date is sent, so every record changed
                ' since then is requested.
                mFilterDt = "01-Apr-2016"
            End If

            mDr.Close()
            ' The body names this branch and the filter date, and the reply rows come under
            ' DS_getmasterResult.
            Dim mjSON As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(mFilterDt, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlDSGetMaster, mjSON, "POST")
            ' On an error status the response body is logged and no row or date is written.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_DSMaster_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If


            mjobj = JObject.Parse(mStrResponse)

            mjArr = mjobj.GetValue("DS_getmasterResult")

            ' An empty array or a status outside 2xx leaves both the master table and
            ' LastSyncDtMaster unchanged.
            If Not (mStrResponse Is Nothing) And (mjArr.Count) > 0 And (mStatusCode >= 200) And (mStatusCode < 300) Then
                ' This first report passes the record count, not a percentage.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                ' JSON property names become the column names read below, such as Altercode, Slcd
                ' and the GST fields.
                mdt = JsonConvert.DeserializeObject(Of DataTable)(mjArr.ToString())
                For Each row As DataRow In mdt.Rows
                    ' With 3 records, the Double result rounds to 33, 67 and 100.
                    BackgroundWorker1.ReportProgress((100 / mjArr.Count) * liCnt)

                    Try
                        ' The connection is reopened here if an earlier row left it closed.
                        If db.State = ConnectionState.Closed Then Connect()
                        gTrans = db.BeginTransaction
                        ' Rows are matched on Altercode plus Slcd, and doubled apostrophes keep
                        ' quoted names inside their SQL literals.
                        mDr = gda.GetRecords("select * from master with (nolock) where altercode='" & row("Altercode").ToString.Replace("'", "''") & "' and slcd ='" & row("Slcd").ToString.Replace("'", "''") & "'", gTrans)
                        If mDr.HasRows = True Then
                            ' The update leaves the row's local Code untouched and changes only
                            ' Name, the three GST fields and TrimName.
                            mStrsql = "update Master set Name = '" & row("Name").ToString.Replace("'", "''") & "',IGST=" & SqlNumber(row("IGST")) & ",CGST=" & SqlNumber(row("CGST")) & ",SGST=" & SqlNumber(row("SGST")) & ",TrimName='" & row("TrimName").ToString.Replace("'", "''") & "' where altercode = '" & row("Altercode").ToString.Replace("'", "''") & "' and slcd='" & row("Slcd").ToString.Replace("'", "''") & "'"
                        Else
                            ' The new Code is one above the current maximum, or 1 when the table
                            ' is empty, and it is read within the same transaction.
                            mVal = gda.GetRecordsCount("select isnull(max(code),0) + 1 from master", gTrans)
                            mStrsql = "Insert into Master (Code,Name,Altercode,Slcd,IGST,CGST,SGST,TrimName) values( " & mVal & ",'" & row("Name").ToString.Replace("'", "''") & "','" & row("Altercode").ToString.Replace("'", "''") & "','" & row("Slcd").ToString.Replace("'", "''") & "'," & SqlNumber(row("IGST")) & "," & SqlNumber(row("CGST")) & "," & SqlNumber(row("SGST")) & ",'" & row("TrimName").ToString.Replace("'", "''") & "')"
                        End If
                        ' The reader is closed before the write, because both share the one
                        ' connection.
                        mDr.Close()
                        gda.InsertUpdateDeleteRecord(mStrsql, gTrans)
                        ' A row that fails is rolled back and logged, and the remaining rows still
                        ' run.
                        gTrans.Commit()

                    Catch ex As Exception
                        lFailed = True
                        ' An error between the select and the write can leave the reader open, so
                        ' it is closed here too.
                        If mDr IsNot Nothing Then mDr.Close()
                        If IsDBNull(gTrans) = False Then
                            ' Rollback is skipped when the transaction no longer has a connection,
                            ' which is the case once it has committed.
                            If gTrans IsNot Nothing AndAlso gTrans.Connection IsNot Nothing Then gTrans.Rollback()
                            CreateTextFile("Errlog_DSMaster_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                    ' The counter advances for failed rows too, so progress still reaches 100.
                    liCnt += 1
                Next
                ' Only a run with no failed row moves LastSyncDtMaster to today. Otherwise the
                ' next run repeats from the old date.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtMaster'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtMaster','" & Format(Now(), "dd-MMM-yyyy") & "')")
                End If
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_DSMaster_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

End Class
