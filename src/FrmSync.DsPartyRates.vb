' Pulls party rates from a remote service and mirrors them into the local PartyRates table, once
' for company rates (slcd CO) and once for item-matched rates (slcd IT). Each sync method posts
' the branch name and slcd, parses the PartyratesResult array into a DataTable, and writes each
' row in its own transaction through NewRateCommand, updating an existing row or inserting one.
' Both methods overwrite the same form fields (mStrResponse, mjobj, mjArr, mStatusCode, mStrsql)
' and use the shared db connection. Progress goes to BackgroundWorker1, and errors are written to
' a log file named after the current status code instead of being raised.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.ComponentModel
Imports System.Data
Imports System.Security.Cryptography

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Syncs CO rates, using the service's CodeChar directly as the local Itemc.
    ''' </summary>
    Private Sub DS_GetPartyRatesCompany()
        Dim lFailed As Boolean
        Dim dt As New DataTable
        Dim indx As Integer
        Dim dR As DataRow
        Dim sqlrdr As SqlDataReader
        Dim objSqlTrans As SqlTransaction
        ' Starting at 1 makes the last row's progress report come out at 100.
        indx = 1
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            ' Without a connection it returns before any table change, so existing rates stay. If
            ' the check itself throws, the error is only logged and the request is still
            ' attempted.
            If Not CheckForInternetConnection() Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_DSPartyR_" + mStatusCode.ToString() + ".txt", ex.Message)
        End Try
        Try
            ' The body has the form {"lSuppName":"<branch>","lSlcd":"CO"}, so the service returns
            ' only CO rates for this branch.
            Dim jsonObject As String = "{""lSuppName"":""" & gBranchName & """,""lSlcd"":""CO""}"
            mStrResponse = methodRequest(mUrlDsGetPartyRates, jsonObject, "POST")

            ' On a status error the raw response is logged and PartyRates is left untouched.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_DSPartyR_" + mStatusCode.ToString() + ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("PartyratesResult")
            ' An empty result array skips everything below, so a reply with no rates never deletes
            ' existing CO rows.
            If Not mStrResponse Is Nothing And mjArr.Count > 0 And (mStatusCode >= 200 And mStatusCode < 300) Then
                BackgroundWorker1.ReportProgress(mjArr.Count)
                ' Columns are inferred from the JSON. A row missing CodeChar or any field read by
                ' NewRateCommand throws inside the per-row Try and counts as a failed row.
                dt = JsonConvert.DeserializeObject(Of DataTable)(mjArr.ToString())
                ' Mark-and-sweep: every CO row is set to Acno 0 here, each row written below gets
                ' Acno -1, and rows still at 0 afterwards were not sent and are deleted. A row
                ' whose transaction rolled back also stays at 0, so after a failed row nothing is
                ' swept.
                gda.InsertUpdateDeleteRecord("update partyrates set Acno = 0 where slcd = 'CO'")
                For Each dR In dt.Rows
                    ' The division is floating-point and CInt rounds, so 3 rows report 33, 67 and
                    ' 100, and 4 rows report 25, 50, 75 and 100.
                    BackgroundWorker1.ReportProgress(CInt((100 / mjArr.Count) * indx))
                    Try
                        ' Each row opens a new transaction on db, so a closed connection is
                        ' reopened first.
                        If db.State = ConnectionState.Closed Then Connect()
                        objSqlTrans = db.BeginTransaction()
                        ' The existence check runs on the row's transaction and connection, which
                        ' lets the later write see the same state.
                        Using selCmd As New SqlCommand("select * from PartyRates with (nolock) where slcd ='CO' and Itemc=@Itemc", objSqlTrans.Connection, objSqlTrans)
                            selCmd.Parameters.AddWithValue("@Itemc", dR("CodeChar"))
                            sqlrdr = selCmd.ExecuteReader()
                        End Using
                        ' The reader is closed in both branches before the write, because the same
                        ' connection can't run another command while a reader is still open on it.
                        If sqlrdr.HasRows Then
                            mStrsql = "update PartyRates set Qty1 = @Qty1,Rate1=@Rate1 ,Qty2=@Qty2,Rate2=@Rate2,Qty3=@Qty3,Rate3=@Rate3,Periodic=@Periodic,Datefrom=@Datefrom,Dateto=@Dateto,SyncTag=@SyncTag,Acno = -1 where slcd = 'CO' and itemc=@Itemc"
                            sqlrdr.Close()
                            Using cmd As SqlCommand = NewRateCommand(mStrsql, objSqlTrans, dR, dR("CodeChar"))
                                cmd.ExecuteNonQuery()
                            End Using
                        Else
                            mStrsql = "Insert into PartyRates (itemc,Qty1,Rate1,Qty2,Rate2,Qty3,Rate3,Periodic,Datefrom,Dateto,Slcd,Acno,SyncTag) values( @Itemc,@Qty1,@Rate1,@Qty2,@Rate2,@Qty3,@Rate3,@Periodic,@Datefrom,@Dateto,'CO',-1,@SyncTag)"
                            sqlrdr.Close()
                            Using cmd As SqlCommand = NewRateCommand(mStrsql, objSqlTrans, dR, dR("CodeChar"))
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                        ' Committing per row means a failure rolls back only that row, and the
                        ' earlier rows stay written.
                        objSqlTrans.Commit()
                    Catch ex As Exception
                        ' The loop then goes on with the next row, and the flag only stops the
                        ' final delete.
                        lFailed = True
                        If Not IsDBNull(objSqlTrans) Then
                            If objSqlTrans IsNot Nothing AndAlso objSqlTrans.Connection IsNot Nothing Then objSqlTrans.Rollback()
                            CreateTextFile("Errlog_DSPartyR_" + mStatusCode.ToString() + ".txt", ex.Message)
                        End If
                    End Try
                    ' Failed rows are counted too, so progress still reaches 100.
                    indx += 1
                Next
                ' This removes CO rates the service no longer sends, unless a rate failed. The reset
                ' that follows puts Acno back to 0 for the next run.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from partyrates where Acno = 0 and Slcd = 'CO'")
                End If
                gda.InsertUpdateDeleteRecord("update partyrates set Acno = 0 where slcd = 'CO'")
            End If
        Catch ex As Exception
            ' A parse error or a failing mark or sweep statement lands here. Rows already set to
            ' Acno 0 stay that way, which matches the state each run starts from.
            CreateTextFile("Errlog_DSPartyR_" + mStatusCode.ToString() + ".txt", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Same flow for IT rates, except that CodeChar is matched against item.MatchedCodes and the
    ''' local item code found is stored as Itemc.
    ''' </summary>
    Private Sub DS_GetPartyRatesItem()
        Dim lFailed As Boolean
        Dim dt As New DataTable
        Dim indx As Integer
        Dim dR As DataRow
        Dim sqlrdr As SqlDataReader
        Dim objSqlTrans As SqlTransaction
        Dim cNo As Long
        indx = 1
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Try
            If Not CheckForInternetConnection() Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_DSPartyR_" + mStatusCode.ToString() + ".txt", ex.Message)
        End Try
        Try
            Dim jsonObject As String = "{""lSuppName"":""" & gBranchName & """,""lSlcd"":""IT""}"
            mStrResponse = methodRequest(mUrlDsGetPartyRates, jsonObject, "POST")

            If CheckStatusErr() Then
                CreateTextFile("Errlog_DSPartyR_" + mStatusCode.ToString() + ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("PartyratesResult")
            If Not mStrResponse Is Nothing And mjArr.Count > 0 And (mStatusCode >= 200 And mStatusCode < 300) Then
                BackgroundWorker1.ReportProgress(mjArr.Count)
                dt = JsonConvert.DeserializeObject(Of DataTable)(mjArr.ToString())
                gda.InsertUpdateDeleteRecord("update partyrates set Acno = 0 where slcd = 'IT'")
                For Each dR In dt.Rows
                    BackgroundWorker1.ReportProgress(CInt((100 / mjArr.Count) * indx))
                    Try
                        If db.State = ConnectionState.Closed Then Connect()
                        objSqlTrans = db.BeginTransaction()
                        Using codeCmd As New SqlCommand("select code from item with (nolock) where MatchedCodes=@MatchedCodes", objSqlTrans.Connection, objSqlTrans)
                            codeCmd.Parameters.AddWithValue("@MatchedCodes", dR("CodeChar"))
                            Dim codeValue As Object = codeCmd.ExecuteScalar()
                            ' With no matching item, or a null code, the rate is written under
                            ' Itemc 0. Later unmatched rows in the same run then update that same
                            ' row.
                            If codeValue Is Nothing OrElse IsDBNull(codeValue) Then
                                cNo = 0
                            Else
                                ' CLng needs a numeric code. Otherwise it throws into the row's
                                ' Catch and the row counts as failed.
                                cNo = CLng(codeValue)
                            End If
                        End Using
                        ' cNo is a Long, so concatenating it gives a bare number such as
                        ' Itemc=1234.
                        sqlrdr = gda.GetRecords("select * from PartyRates with (nolock) where slcd ='IT' and Itemc=" & cNo, objSqlTrans)
                        If sqlrdr.HasRows Then
                            mStrsql = "update PartyRates set Qty1 = @Qty1,Rate1=@Rate1 ,Qty2=@Qty2,Rate2=@Rate2,Qty3=@Qty3,Rate3=@Rate3,Periodic=@Periodic,Datefrom=@Datefrom,Dateto=@Dateto,SyncTag=@SyncTag,Acno = -1 where slcd = 'IT' and itemc=@Itemc"
                            sqlrdr.Close()
                            ' The looked-up cNo, not CodeChar, becomes @Itemc, so the update
                            ' targets the local item's row.
                            Using cmd As SqlCommand = NewRateCommand(mStrsql, objSqlTrans, dR, cNo)
                                cmd.ExecuteNonQuery()
                            End Using
                        Else
                            mStrsql = "Insert into PartyRates (itemc,Qty1,Rate1,Qty2,Rate2,Qty3,Rate3,Periodic,Datefrom,Dateto,Slcd,Acno,SyncTag) values( @Itemc,@Qty1,@Rate1,@Qty2,@Rate2,@Qty3,@Rate3,@Periodic,@Datefrom,@Dateto,'IT',-1,@SyncTag)"
                            sqlrdr.Close()
                            Using cmd As SqlCommand = NewRateCommand(mStrsql, objSqlTrans, dR, cNo)
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                        objSqlTrans.Commit()
                    Catch ex As Exception
                        lFailed = True
                        If Not IsDBNull(objSqlTrans) Then
                            If objSqlTrans IsNot Nothing AndAlso objSqlTrans.Connection IsNot Nothing Then objSqlTrans.Rollback()
                            CreateTextFile("Errlog_DSPartyR_" + mStatusCode.ToString() + ".txt", ex.Message)
                        End If
                    End Try
                    indx += 1
                Next
                ' This deletes IT rates not written in this run, unless a rate failed, then resets
                ' Acno.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from partyrates where Acno = 0 and Slcd = 'IT'")
                End If
                gda.InsertUpdateDeleteRecord("update partyrates set Acno = 0 where slcd = 'IT'")
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_DSPartyR_" + mStatusCode.ToString() + ".txt", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the parameterised command for both the update and the insert SQL, bound to the
    ''' caller's transaction and its connection. The caller disposes it. Itemc is passed separately
    ''' because CO uses CodeChar and IT uses the looked-up item code. Both SQL texts use the same
    ''' parameter names, so one parameter set fits either.
    ''' </summary>
    Private Function NewRateCommand(ByVal sql As String, ByVal trans As SqlTransaction, ByVal dR As DataRow, ByVal itemc As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, trans.Connection, trans)
        cmd.Parameters.AddWithValue("@Itemc", itemc)
        ' Quantities and rates are passed with the type the JSON produced, and a DBNull value
        ' reaches the database as NULL.
        cmd.Parameters.AddWithValue("@Qty1", dR("Qty1"))
        cmd.Parameters.AddWithValue("@Rate1", dR("Rate1"))
        cmd.Parameters.AddWithValue("@Qty2", dR("Qty2"))
        cmd.Parameters.AddWithValue("@Rate2", dR("Rate2"))
        cmd.Parameters.AddWithValue("@Qty3", dR("Qty3"))
        cmd.Parameters.AddWithValue("@Rate3", dR("Rate3"))
        ' These four are converted with ToString, so a DBNull becomes an empty string rather than
        ' NULL, and a date is sent as text in the current culture's format.
        cmd.Parameters.AddWithValue("@Periodic", dR("Periodic").ToString())
        cmd.Parameters.AddWithValue("@Datefrom", dR("Datefrom").ToString())
        cmd.Parameters.AddWithValue("@Dateto", dR("Dateto").ToString())
        cmd.Parameters.AddWithValue("@SyncTag", dR("SyncTag").ToString())
        Return cmd
    End Function

End Class
