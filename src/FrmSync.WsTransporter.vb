' Pulls transporter master records from a web service and writes them into the local Master table,
' keyed by their alter code. A sync date stored in ModuleName bounds the request: it is read first
' and sent with the branch name and the "TP" type. The JSON reply is turned into Master objects.
' Each record is upserted in its own transaction while progress goes to BackgroundWorker1.
' AddParam feeds every value into the SQL commands, and any failure is written to a log file named
' after the current status code.
Imports System.Data
Imports System.Data.SqlClient
Imports DataMember
Imports Newtonsoft.Json.Linq
Imports System.Xml.Serialization

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

#Region "Web Service Calling"

    ''' <summary>
    ''' Pulls transporter ("TP") master records changed since the last sync date, then inserts or
    ''' updates each one locally. The new sync date is stored only if the response holds at least
    ''' one record and none fails.
    ''' </summary>
    Private Sub WS_GetTransporter()
        Dim lFailed As Boolean
        Dim tran As SqlTransaction
        Dim mMasterType As String
        Dim i As Integer
        Dim l_row As Long
        Dim mDr As SqlDataReader
        Dim cmd As SqlCommand

        Dim mMasterList As IList(Of Master)
        i = 1
        Dim mlastdate As Date

        mMasterType = "TP"
        ' Lets the form process pending messages, then resets the API timer's interval before the
        ' network work starts.
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Dim mreqData As String
        Try
            ' An exception from the connectivity check is only logged, and the sync then
            ' continues. Only a False result stops the sync.
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_WSTemp_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
        Try

            mDr = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtTP'")
            If mDr.HasRows = True Then
                mDr.Read()
                ' The stored date is formatted as text and converted back to a Date. When no row
                ' exists, the fixed fallback date below is used instead.
                mlastdate = Format(mDr.Item("Dt1"), "dd-MMM-yyyy")

            Else
                mlastdate = "01-Apr-2016"
            End If
            mDr.Close()
            ' Builds the JSON body by hand, with three fields: the branch name, the date as
            ' dd-MMM-yyyy, and the master type code.
            mreqData = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(mlastdate, "dd-MMM-yyyy") & """,""lSlcd"":""" & mMasterType & """}"


            mStrResponse = methodRequest(mUrlWSGetMaster, mreqData, "POST")
            ' On a status error the raw response is logged and the sync date is left untouched, so
            ' the same range is requested next time.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_WSTemp_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("WSMasterResult")
            mStrResponse = ""
            If mStrResponse IsNot Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then
                mMasterList = mjArr.ToObject(Of IList(Of Master))()
                ' The record count goes through the progress channel first. The per-record
                ' percentages follow.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                mjobj = Nothing
                mjArr = Nothing

                For Each mMaster In mMasterList

                    ' The / operator divides as floating point and the result becomes an Integer.
                    ' With 3 records the calls report 33, 67 and 100, because 33.33, 66.67 and 100
                    ' are rounded.
                    BackgroundWorker1.ReportProgress((100 / mMasterList.Count) * i)
                    Try
                        If db.State = ConnectionState.Closed Then Connect()
                        ' Each record gets its own transaction. A failure rolls back only that
                        ' record, and records already committed stay.
                        tran = db.BeginTransaction
                        cmd = New SqlCommand("select * from master with (nolock) where altercode=@Altercode and slcd in('TP') ", db, tran)
                        AddParam(cmd, "@Altercode", mMaster.Altercode)
                        mDr = cmd.ExecuteReader()

                        ' An existing TP row with the same alter code means update. Otherwise a
                        ' new row is inserted.
                        If mDr.HasRows = True Then
                            mStrsql = "update Master set Name = @Name,Address=@Address,Address1=@Address1,Address2=@Address2," & _
                            "Mobile=@Mobile,Email=@Email,Status=@Status,TrimName=@TrimName,Telephone=@Telephone," & _
                            "Telephone1=@Telephone1,Transport=@Transport,LockDate=@LockDate,Under=@Under,BranchCode=@BranchCode," & _
                            "mastertype=@MasterType,HOcode=@HOcode,MonthlyTarget=@MonthlyTarget,Commission=@Commission,FldDec1=@FldDec1" & _
                            ",FldDec2=@FldDec2,SyncTag='' where altercode = @Altercode and slcd in('TP') "
                        Else
                            ' The new local code is the current maximum plus one, read inside the
                            ' transaction. If the highest code is 41, the insert uses 42, and an
                            ' empty table gives 1.
                            l_row = gda.GetRecordsCount("select isnull(max(code),0) + 1 from master", tran)
                            mStrsql = "Insert into Master (Code,Name,Altercode,Slcd,Address,Address1,Address2,Mobile,Email,Status,TrimName,Telephone,Telephone1,Transport,LockDate,Under,HOcode,BranchCode,mastertype,MonthlyTarget,Commission,FldDec1,FldDec2) " & _
                                "values( @Code,@Name,@Altercode,@Slcd,@Address,@Address1,@Address2,@Mobile," & _
                                "@Email,@Status,@TrimName,@Telephone,@Telephone1,@Transport,@LockDate," & _
                                "@Under,@HOcode,@BranchCode," & _
                                "@MasterType,@MonthlyTarget,@Commission,@FldDec1,@FldDec2)"
                        End If

                        mDr.Close()
                        ' The same parameter set serves both statements. The update text has no
                        ' @Code, so on updates the value left in l_row is not used.
                        cmd = New SqlCommand(mStrsql, db, tran)
                        AddParam(cmd, "@Code", l_row)
                        AddParam(cmd, "@Name", mMaster.Name)
                        AddParam(cmd, "@Altercode", mMaster.Altercode)
                        AddParam(cmd, "@Slcd", mMaster.Slcd)
                        AddParam(cmd, "@Address", mMaster.Address)
                        AddParam(cmd, "@Address1", mMaster.Address1)
                        AddParam(cmd, "@Address2", mMaster.Address2)
                        AddParam(cmd, "@Mobile", mMaster.Mobile)
                        AddParam(cmd, "@Email", mMaster.Email)
                        AddParam(cmd, "@Status", mMaster.Status)
                        AddParam(cmd, "@TrimName", mMaster.TrimName)
                        AddParam(cmd, "@Telephone", mMaster.Telephone)
                        AddParam(cmd, "@Telephone1", mMaster.Telephone1)
                        AddParam(cmd, "@Transport", mMaster.Transport)
                        AddParam(cmd, "@LockDate", mMaster.LockDate)
                        AddParam(cmd, "@Under", mMaster.Under)
                        ' HOcode stores the code sent by the service. The local Code column keeps
                        ' its own numbering.
                        AddParam(cmd, "@HOcode", mMaster.Code)
                        AddParam(cmd, "@BranchCode", mMaster.BranchCode)
                        AddParam(cmd, "@MasterType", mMaster.MasterType)
                        AddParam(cmd, "@MonthlyTarget", mMaster.MonthlyTarget)
                        AddParam(cmd, "@Commission", mMaster.Commission)
                        AddParam(cmd, "@FldDec1", mMaster.FldDec1)
                        AddParam(cmd, "@FldDec2", mMaster.FldDec2)
                        cmd.ExecuteNonQuery()
                        tran.Commit()
                    Catch ex As Exception
                        ' Any failed record stops the sync date from advancing, yet the loop still
                        ' processes the remaining records.
                        lFailed = True
                        If IsDBNull(tran) = False Then
                            If tran IsNot Nothing AndAlso tran.Connection IsNot Nothing Then tran.Rollback()
                            CreateTextFile("Errlog_WSTemp_" & mStatusCode.ToString & ".txt", mStrsql & vbNewLine & ex.Message)
                        End If
                    End Try
                    i = i + 1
                Next
                ' Runs after the loop when no single record failed, so the next run starts from
                ' today. After a failed record the date stays, and it is asked for again.
                If Not lFailed Then
                    ' Deleting before inserting leaves a single LastSyncDtTP row, which is the one
                    ' read at the start of the next run.
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtTP'", 0)
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtTP','" & Format(Now, "dd-MMM-yyyy") & "')", 0)
                End If

            End If

        Catch ex As Exception
            CreateTextFile("Errlog_WSTemp_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try


    End Sub
#End Region

    ''' <summary>
    ''' Turns Nothing into an empty string, because a parameter whose value is Nothing is sent with
    ''' no value at all. As a result, missing fields are stored as '' rather than NULL.
    ''' </summary>
    Private Sub AddParam(ByVal cmd As SqlCommand, ByVal name As String, ByVal value As Object)
        If value Is Nothing Then value = String.Empty
        cmd.Parameters.AddWithValue(name, value)
    End Sub

End Class
