Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.Net.WebClient
Imports System.Data.OleDb
Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Pulls company records changed since the stored LastSyncDtCompany date and upserts each one
  ''' into the local Company table by Altercode, one transaction per record. The stored date moves
  ''' to today only when every record succeeds.
  ''' </summary>
  Private Sub WS_GetCompany()
      Dim lFailed As Boolean
    Dim tnx As SqlTransaction
    Dim dr As SqlDataReader
    Dim ctr As Integer = 1

    Dim mParaValue As String
    Dim mDate As Date
    Dim mCode As String = ""

    ' Lets the form process pending window messages before the network call blocks.
    Application.DoEvents()
    ' Each run puts the API timer back to the configured interval.
    TimerAPI.Interval = mInterval

    Try
      ' Without a connection the method leaves early and the stored sync date is unchanged. If the
      ' check itself throws, the error is only logged and the method goes on to the request.
      If CheckForInternetConnection() = False Then
        Exit Sub
      End If
    Catch Excp As Exception
      CreateTextFile("Errlog_Company_" & mStatusCode.ToString & ".txt", Excp.Message)
    End Try

    Try

      dr = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtCompany'")
      If dr.HasRows Then
        dr.Read()
        ' Formatting and converting back drops any time of day, so the request always carries a
        ' whole date.
        mDate = Format(dr("Dt1"), "dd-MMM-yyyy")
      Else
        ' With no stored date, the first run asks for everything since this fixed date.
        mDate = "01-Apr-2016"
      End If
      dr.Close()

      ' The JSON body is built by concatenation from the branch name and the date in dd-MMM-yyyy
      ' form, for example "lDate":"05-Jan-2020".
      mParaValue = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(mDate, "dd-MMM-yyyy") & """}"

      mStrResponse = methodRequest(mUrlWSGetCompany, mParaValue, "POST")

      ' An error status is logged with the raw response, under a file name holding the status
      ' code, and the sync date is left as it was.
      If CheckStatusErr() Then
        CreateTextFile("Errlog_WSCompany_" & mStatusCode.ToString & ".txt", mStrResponse)
        Exit Sub
      End If

      ' A response that is not a JSON object, or that lacks WSCompanyResult, throws here or at the
      ' Count test below and ends in the outer Catch.
      mjobj = JObject.Parse(mStrResponse)
      ' get JSON result objects into a list
      mjArr = mjobj.GetValue("WSCompanyResult")

      ' The response text is cleared once parsed, so it is not held during the record loop.
      mStrResponse = ""

      ' Records are applied only for a 2xx status and a non-empty array. Otherwise the stored date
      ' stays and the same range is asked for next run.
      If Not mStrResponse Is Nothing And mjArr.Count > 0 And (mStatusCode >= 200 And mStatusCode < 300) Then
        ' This first report carries the record count, not a percentage.
        BackgroundWorker1.ReportProgress(mjArr.Count)

        ' The parsed JSON is released once converted to the typed list.
        Dim myList = mjArr.ToObject(Of IList(Of DataMember.Company))()

        mjobj = Nothing
        mjArr = Nothing
        'Company Insert 
        For Each lCompany In myList
          ' The Double result is passed as an Integer percentage. For example, with 3 records,
          ' ctr=1 gives 33.33, reported as 33, and ctr=3 gives 100.
          BackgroundWorker1.ReportProgress((100 / myList.Count) * (ctr))
          Try
            ' The connection is reopened if needed because each record starts its own transaction
            ' on it.
            If db.State = ConnectionState.Closed Then Connect()
            tnx = db.BeginTransaction
            ' @p0 is the Altercode, @p1 on the fields in this order.
            Dim lValues() As Object = {lCompany.Altercode, lCompany.Name, lCompany.Shortname, lCompany.Address, lCompany.Address1, lCompany.Address2,
                lCompany.Telephone, lCompany.Telephone1, lCompany.Ptax, lCompany.Psc, lCompany.ContactPerson1, lCompany.ContactPerson2,
                lCompany.Contact1Mobile, lCompany.Contact2Mobile, lCompany.Email, lCompany.Status, lCompany.Expiry, lCompany.Dori, lCompany.Generic,
                lCompany.SCDis, lCompany.Ssc, lCompany.Stax, lCompany.Addsc, lCompany.TrimName, lCompany.InvPrintOrder, lCompany.FDisP, lCompany.VAT,
                lCompany.Inclusive, lCompany.SaleDisOnTR, lCompany.SeriesLock, lCompany.BrExpLock, lCompany.MTag, lCompany.MinGP,
                lCompany.RateDiffCNdt, lCompany.PwdProtect, lCompany.LockAIOCD, lCompany.LockIMS, lCompany.Dis, lCompany.DisFM, lCompany.CompGroup,
                lCompany.LockBilling, lCompany.Gdn, lCompany.Website, lCompany.MailSchedule, lCompany.DivWiseMail, lCompany.SyncIdMod,
                lCompany.BoxConv, lCompany.MaxDueLimit, lCompany.SyncNo, lCompany.MinPurMargin, lCompany.Flag, lCompany.SyncTag}
            ' The whole value array is bound though only @p0 is used here. NewCommand turns any
            ' Nothing field into an empty string, so missing values are stored as "".
            dr = NewCommand("select * from company with (nolock) where Altercode=@p0", tnx, lValues).ExecuteReader()
            ' An existing Altercode is updated. That path also forces SuppCode to 0 and clears
            ' SyncTag, so @p51 goes unused.
            If dr.HasRows Then
              'update
              mStrsql = "update Company set Name = @p1,Shortname=@p2,Address=@p3,Address1=@p4," _
                                                     & "Address2=@p5,Telephone=@p6,Telephone1=@p7,Ptax=@p8," _
                                                     & "Psc=@p9,ContactPerson1=@p10,ContactPerson2=@p11," _
                                                     & "Contact1Mobile=@p12,Contact2Mobile=@p13,Email=@p14,Status=@p15," _
                                                     & "Expiry=@p16,dori=@p17,Generic=@p18,SCDis=@p19,Ssc=@p20," _
                                                     & "Stax=@p21,addsc=@p22,Trimname=@p23,InvPrintOrder=@p24,FDisP=@p25," _
                                                     & "VAT=@p26,Inclusive=@p27,SaleDisOnTR=@p28,SeriesLock=@p29,BrExpLock=@p30," _
                                                     & "mTag=@p31,MinGP=@p32,RateDiffCNdt=@p33,PwdProtect=@p34,LockAIOCD=@p35,LockIMS=@p36," _
                                                     & "Dis=@p37,DisFM=@p38,CompGroup=@p39,LockBilling=@p40,Gdn=@p41,Website=@p42," _
                                                     & "MailSchedule=@p43,DivWiseMail=@p44,SyncIdMod=@p45,BoxConv=@p46,SuppCode=0,MaxDueLimit=@p47,SyncNo=@p48," _
                                                     & "MinPurMargin=@p49,Flag=@p50,SyncTag='' where Altercode=@p0"
            Else

              'insert 
              mCode = gda.GetRecordsCount("select isnull(max(code),0) + 1 from company", tnx)
              ' The new local code is the highest existing code plus one, read inside this
              ' record's transaction. An empty table gives 1. It goes into the SQL as literal
              ' text, @p51 fills SyncTag, and SuppCode is 0.
              mStrsql = "Insert into Company (code,Altercode,name,Shortname,Address,Address1,Address2,Telephone,Telephone1,Ptax,Psc,ContactPerson1,ContactPerson2" _
                                           & ",Contact1Mobile,Contact2Mobile,Email,Status,Expiry,dori,Generic,SCDis,Ssc,Stax,addsc,TrimName,InvPrintOrder,FDisP,VAT" _
                                           & ",Inclusive,SaleDisOnTR,SeriesLock,BrExpLock,mTag,MinGP,SyncTag,RateDiffCNdt,PwdProtect,LockAIOCD,LockIMS,Dis,DisFM,CompGroup" _
                                           & ",LockBilling,Gdn,Website,MailSchedule,DivWiseMail,SyncIdMod,BoxConv,SuppCode,MaxDueLimit,SyncNo,MinPurMargin,Flag) values( " & mCode & _
                                           ",@p0,@p1,@p2,@p3,@p4,@p5,@p6" &
                                           ",@p7,@p8,@p9,@p10,@p11,@p12,@p13" &
                                           ",@p14,@p15,@p16,@p17,@p18,@p19,@p20,@p21" &
                                           ",@p22,@p23,@p24,@p25,@p26,@p27,@p28" &
                                           ",@p29,@p30,@p31,@p32,@p51,@p33,@p34,@p35,@p36,@p37" &
                                           ",@p38,@p39,@p40,@p41,@p42,@p43,@p44" &
                                           ",@p45,@p46,0,@p47,@p48,@p49,@p50)"
            End If
            ' The reader must be closed before the upsert, because the connection will not run a
            ' second command while a reader is open on it.
            dr.Close()

            ' The same array is bound again, so the @pN numbers in both statements must follow its
            ' order.
            NewCommand(mStrsql, tnx, lValues).ExecuteNonQuery()
            ' The commit covers only this record. Earlier records stay committed even if a later
            ' one fails.
            tnx.Commit()
          Catch ex As Exception
            ' One failed record blocks the sync-date update, so its range is requested again next
            ' run. The loop still goes on to the next record.
            lFailed = True
            If Not IsDBNull(tnx) Then
              ' Rollback is tried only while the transaction still has a connection. The log keeps
              ' both the SQL text and the message.
              If tnx IsNot Nothing AndAlso tnx.Connection IsNot Nothing Then tnx.Rollback()
              CreateTextFile("Errlog_WSCompany_" & mStatusCode.ToString & ".txt", mStrsql & vbCrLf & ex.Message)
            End If
          End Try
          ctr += 1
        Next

        'handle insert or update for LastSyncDtCompany
        If Not lFailed Then
            ' Delete then insert leaves one LastSyncDtCompany row holding today's date. These two
            ' statements run outside any record transaction.
            gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtCompany'", 0)
            gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtCompany','" & Format(Now, "dd-MMM-yyyy") & "')", 0)
        End If
      End If
    Catch ex As Exception
      ' Failures outside the per-record loop, such as parse errors, are logged here and leave the
      ' sync date unchanged.
      CreateTextFile("Errlog_WSCompany_" & mStatusCode.ToString & ".txt", ex.Message)
    End Try

  End Sub

  ''' <summary>
  ''' Same flow as WS_GetCompany for salts, stored under LastSyncDtSalt. The service's Code is kept
  ''' as the local key, so no local code is generated.
  ''' </summary>
  Private Sub WS_GetSalt()
      Dim lFailed As Boolean
    Dim tnx As SqlTransaction
    Dim dr As SqlDataReader
    Dim ctr As Integer = 1

    Dim mParaValue As String
    Dim mDate As Date
    Dim mCode As String = ""

    Application.DoEvents()
    TimerAPI.Interval = mInterval

    Try
      If CheckForInternetConnection() = False Then
        Exit Sub
      End If
    Catch Excp As Exception
      ' A throwing connection check is logged to the salt log, and the request still goes ahead.
      CreateTextFile("Errlog_WSSalt_" & mStatusCode.ToString & ".txt", Excp.Message)
    End Try

    Try

      dr = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtSalt'")
      If dr.HasRows Then
        dr.Read()
        mDate = Format(dr("Dt1"), "dd-MMM-yyyy")
      Else
        mDate = "01-Apr-2016"
      End If
      dr.Close()

      ' This body has only the branch name and date, with no slcd field.
      mParaValue = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(mDate, "dd-MMM-yyyy") & """}"

      mStrResponse = methodRequest(mUrlWSGetSalt, mParaValue, "POST")

      If CheckStatusErr() Then
        CreateTextFile("Errlog_WSSalt_" & mStatusCode.ToString & ".txt", mStrResponse)
        Exit Sub
      End If

      ' A missing WSSaltResult key leads to the outer Catch through the Count test.
      mjobj = JObject.Parse(mStrResponse)
      ' get JSON result objects into a list
      mjArr = mjobj.GetValue("WSSaltResult")

      mStrResponse = ""

      If Not mStrResponse Is Nothing And mjArr.Count > 0 And (mStatusCode >= 200 And mStatusCode < 300) Then
        BackgroundWorker1.ReportProgress(mjArr.Count)

        Dim myList = mjArr.ToObject(Of IList(Of DataMember.Salt))()
        mjobj = Nothing
        mjArr = Nothing

        For Each lSalt In myList
          BackgroundWorker1.ReportProgress((100 / myList.Count) * (ctr))
          Try
            If db.State = ConnectionState.Closed Then Connect()
            tnx = db.BeginTransaction

            ' @p0 is the Code, @p1 on the fields in this order.
            Dim lValues() As Object = {lSalt.Code, lSalt.Name, lSalt.Altercode, lSalt.TrimName, lSalt.PresReq, lSalt.Status, lSalt.SaltType, lSalt.Flag}
            ' Rows are matched on Code alone. Unused array values are bound but ignored.
            dr = NewCommand("select * from salt with (nolock) where code=@p0", tnx, lValues).ExecuteReader()
            ' The update leaves Altercode (@p2) unchanged and clears SyncTag. Both the update and
            ' the insert set TaxExempted to 'N'.
            If dr.HasRows Then
              'update
              mStrsql = "update salt set Name = @p1,Trimname=@p3,PresReq=@p4,status=@p5," _
                                        & "SaltType=@p6,Flag=@p7,SyncTag='',TaxExempted='N' where code=@p0"
            Else
              'insert 
              mStrsql = "Insert into salt (Code,Name,Altercode,TrimName,PresReq,Status,SaltType,Flag,TaxExempted) values( " _
                                        & "@p0,@p1,@p2,@p3,@p4" _
                                        & ",@p5,@p6,@p7,'N')"

            End If
            ' The reader is closed before the next command runs on the same connection.
            dr.Close()

            NewCommand(mStrsql, tnx, lValues).ExecuteNonQuery()
            tnx.Commit()
          Catch ex As Exception
            ' Any failed salt keeps LastSyncDtSalt at its old date for the next run.
            lFailed = True
            If Not IsDBNull(tnx) Then
              If tnx IsNot Nothing AndAlso tnx.Connection IsNot Nothing Then tnx.Rollback()
              CreateTextFile("Errlog_WSSalt_" & mStatusCode.ToString & ".txt", mStrsql & vbCrLf & ex.Message)
            End If
          End Try
          ctr += 1
        Next

        'handle insert or update for LastSyncDtSalt
        If Not lFailed Then
            gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtSalt'", 0)
            gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtSalt','" & Format(Now, "dd-MMM-yyyy") & "')", 0)
        End If
      End If
    Catch ex As Exception
      ' The log text here is mStrResponse, not the exception message.
      CreateTextFile("Errlog_WSSalt_" & mStatusCode.ToString & ".txt", mStrResponse)
    End Try
  End Sub

End Class
