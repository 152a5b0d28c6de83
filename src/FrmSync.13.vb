Imports System.Data.SqlClient
Imports System.ComponentModel
Imports Newtonsoft.Json.Linq
Imports System.Threading
Imports System.Net.WebClient
Imports System.Data.OleDb
Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

  Private Sub WS_GetCompany()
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
      CreateTextFile("Errlog_Company_" & mStatusCode.ToString & ".txt", Excp.Message)
    End Try

    Try

      dr = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtCompany'")
      If dr.HasRows Then
        dr.Read()
        mDate = Format(dr("Dt1"), "dd-MMM-yyyy")
      Else
        mDate = "01-Apr-2016"
      End If
      dr.Close()

      mParaValue = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(mDate, "dd-MMM-yyyy") & """}"

      mStrResponse = methodRequest(mUrlWSGetCompany, mParaValue, "POST")

      If CheckStatusErr() Then
        CreateTextFile("Errlog_WSCompany_" & mStatusCode.ToString & ".txt", mStrResponse)
        Exit Sub
      End If

      mjobj = JObject.Parse(mStrResponse)
      ' get JSON result objects into a list
      mjArr = mjobj.GetValue("WSCompanyResult")

      mStrResponse = ""

      If Not mStrResponse Is Nothing And mjArr.Count > 0 And (mStatusCode >= 200 And mStatusCode < 300) Then
        BackgroundWorker1.ReportProgress(mjArr.Count)

        Dim myList = mjArr.ToObject(Of IList(Of DataMember.Company))()

        mjobj = Nothing
        mjArr = Nothing
        'Company Insert 
        For Each pvd In myList
          BackgroundWorker1.ReportProgress((100 / myList.Count) * (ctr))
          Try
            If db.State = ConnectionState.Closed Then Connect()
            tnx = db.BeginTransaction
            dr = gda.GetRecords("select * from company with (nolock) where Altercode='" & pvd.Altercode.ToString & "'", tnx)
            If dr.HasRows Then
              'update
              mStrsql = "update Company set Name = '" & pvd.Name & "',Shortname='" & pvd.Shortname & "',Address='" & pvd.Address & "',Address1='" & pvd.Address1 & "'," _
                                                     & "Address2='" & pvd.Address2 & "',Telephone='" & pvd.Telephone & "',Telephone1='" & pvd.Telephone1 & "',Ptax=" & pvd.Ptax & "," _
                                                     & "Psc=" & pvd.Psc & ",ContactPerson1='" & pvd.ContactPerson1 & "',ContactPerson2='" & pvd.ContactPerson2 & "'," _
                                                     & "Contact1Mobile='" & pvd.Contact1Mobile & "',Contact2Mobile='" & pvd.Contact2Mobile & "',Email='" & pvd.Email & "',Status='" & pvd.Status & "'," _
                                                     & "Expiry='" & pvd.Expiry & "',dori='" & pvd.Dori & "',Generic='" & pvd.Generic & "',SCDis='" & pvd.SCDis & "',Ssc=" & pvd.Ssc & "," _
                                                     & "Stax=" & pvd.Stax & ",addsc='" & pvd.Addsc & "',Trimname='" & pvd.TrimName & "',InvPrintOrder=" & pvd.InvPrintOrder & ",FDisP=" & pvd.FDisP & "," _
                                                     & "VAT=" & pvd.VAT & ",Inclusive='" & pvd.Inclusive & "',SaleDisOnTR='" & pvd.SaleDisOnTR & "',SeriesLock='" & pvd.SeriesLock & "',BrExpLock=" & pvd.BrExpLock & "," _
                                                     & "mTag='" & pvd.MTag & "',MinGP=" & pvd.MinGP & ",RateDiffCNdt='" & pvd.RateDiffCNdt & "',PwdProtect='" & pvd.PwdProtect & "',LockAIOCD='" & pvd.LockAIOCD & "',LockIMS='" & pvd.LockIMS & "'," _
                                                     & "Dis=" & pvd.Dis & ",DisFM='" & pvd.DisFM & "',CompGroup=" & pvd.CompGroup & ",LockBilling='" & pvd.LockBilling & "',Gdn=" & pvd.Gdn & ",Website='" & pvd.Website & "'," _
                                                     & "MailSchedule='" & pvd.MailSchedule & "',DivWiseMail='" & pvd.DivWiseMail & "',SyncIdMod=" & pvd.SyncIdMod & ",BoxConv='" & pvd.BoxConv & "',SuppCode=0,MaxDueLimit=" & pvd.MaxDueLimit & ",SyncNo=" & pvd.SyncNo & "," _
                                                     & "MinPurMargin=" & pvd.MinPurMargin & ",Flag='" & pvd.Flag & "',SyncTag='' where Altercode='" & pvd.Altercode.ToString & "'"
            Else

              'insert 
              mCode = gda.GetRecordsCount("select isnull(max(code),0) + 1 from company", tnx)
              mStrsql = "Insert into Company (code,Altercode,name,Shortname,Address,Address1,Address2,Telephone,Telephone1,Ptax,Psc,ContactPerson1,ContactPerson2" _
                                           & ",Contact1Mobile,Contact2Mobile,Email,Status,Expiry,dori,Generic,SCDis,Ssc,Stax,addsc,TrimName,InvPrintOrder,FDisP,VAT" _
                                           & ",Inclusive,SaleDisOnTR,SeriesLock,BrExpLock,mTag,MinGP,SyncTag,RateDiffCNdt,PwdProtect,LockAIOCD,LockIMS,Dis,DisFM,CompGroup" _
                                           & ",LockBilling,Gdn,Website,MailSchedule,DivWiseMail,SyncIdMod,BoxConv,SuppCode,MaxDueLimit,SyncNo,MinPurMargin,Flag) values( " & mCode & _
                                           ",'" & pvd.Altercode & "','" & pvd.Name & "','" & pvd.Shortname & "','" & pvd.Address & "','" & pvd.Address1 & "','" & pvd.Address2 & "','" & pvd.Telephone & "'" &
                                           ",'" & pvd.Telephone1 & "'," & pvd.Ptax & "," & pvd.Psc & ",'" & pvd.ContactPerson1 & "','" & pvd.ContactPerson2 & "','" & pvd.Contact1Mobile & "','" & pvd.Contact2Mobile & "'" &
                                           ",'" & pvd.Email & "','" & pvd.Status & "','" & pvd.Expiry & "','" & pvd.Dori & "','" & pvd.Generic & "','" & pvd.SCDis & "'," & pvd.Ssc & "," & pvd.Stax &
                                           ",'" & pvd.Addsc & "','" & pvd.TrimName & "'," & pvd.InvPrintOrder & "," & pvd.FDisP & "," & pvd.VAT & ",'" & pvd.Inclusive & "','" & pvd.SaleDisOnTR & "'" &
                                           ",'" & pvd.SeriesLock & "'," & pvd.BrExpLock & ",'" & pvd.MTag & "'," & pvd.MinGP & ",'" & pvd.SyncTag & "','" & pvd.RateDiffCNdt & "','" & pvd.PwdProtect & "','" & pvd.LockAIOCD & "','" & pvd.LockIMS & "'," & pvd.Dis &
                                           ",'" & pvd.DisFM & "'," & pvd.CompGroup & ",'" & pvd.LockBilling & "'," & pvd.Gdn & ",'" & pvd.Website & "','" & pvd.MailSchedule & "','" & pvd.DivWiseMail & "'" &
                                           "," & pvd.SyncIdMod & ",'" & pvd.BoxConv & "',0," & pvd.MaxDueLimit & "," & pvd.SyncNo & "," & pvd.MinPurMargin & ",'" & pvd.Flag & "')"
            End If
            dr.Close()

            gda.InsertUpdateDeleteRecord(mStrsql, tnx, 0)
            tnx.Commit()
          Catch ex As Exception
              lFailed = True
            If Not IsDBNull(tnx) Then
              If tnx IsNot Nothing AndAlso tnx.Connection IsNot Nothing Then tnx.Rollback()
              CreateTextFile("Errlog_WSCompany_" & mStatusCode.ToString & ".txt", mStrsql & vbCrLf & ex.Message)
            End If
          End Try
          ctr += 1
        Next

        'handle insert or update for LastSyncDtCompany
        If Not lFailed Then
            gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtCompany'", 0)
            gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtCompany','" & Format(Now, "dd-MMM-yyyy") & "')", 0)
        End If
      End If
    Catch ex As Exception
      CreateTextFile("Errlog_WSCompany_" & mStatusCode.ToString & ".txt", ex.Message)
    End Try

  End Sub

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

      mParaValue = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(mDate, "dd-MMM-yyyy") & """}"

      mStrResponse = methodRequest(mUrlWSGetSalt, mParaValue, "POST")

      If CheckStatusErr() Then
        CreateTextFile("Errlog_WSSalt_" & mStatusCode.ToString & ".txt", mStrResponse)
        Exit Sub
      End If

      mjobj = JObject.Parse(mStrResponse)
      ' get JSON result objects into a list
      mjArr = mjobj.GetValue("WSSaltResult")

      mStrResponse = ""

      If Not mStrResponse Is Nothing And mjArr.Count > 0 And (mStatusCode >= 200 And mStatusCode < 300) Then
        BackgroundWorker1.ReportProgress(mjArr.Count)

        Dim myList = mjArr.ToObject(Of IList(Of DataMember.Salt))()
        mjobj = Nothing
        mjArr = Nothing

        For Each pvd In myList
          BackgroundWorker1.ReportProgress((100 / myList.Count) * (ctr))
          Try
            If db.State = ConnectionState.Closed Then Connect()
            tnx = db.BeginTransaction

            dr = gda.GetRecords("select * from salt with (nolock) where code=" & pvd.Code, tnx)
            If dr.HasRows Then
              'update
              mStrsql = "update salt set Name = '" & pvd.Name & "',Trimname='" & pvd.TrimName & "',PresReq='" & pvd.PresReq & "',status='" & pvd.Status & "'," _
                                        & "SaltType='" & pvd.SaltType & "',Flag='" & pvd.Flag & "',SyncTag='',TaxExempted='N' where code=" & pvd.Code
            Else
              'insert 
              mStrsql = "Insert into salt (Code,Name,Altercode,TrimName,PresReq,Status,SaltType,Flag,TaxExempted) values( " _
                                        & pvd.Code & ",'" & pvd.Name & "','" & pvd.Altercode & "','" & pvd.TrimName & "','" & pvd.PresReq _
                                        & "','" & pvd.Status & "','" & pvd.SaltType & "','" & pvd.Flag & "','N')"

            End If
            dr.Close()

            gda.InsertUpdateDeleteRecord(mStrsql, tnx, 0)
            tnx.Commit()
          Catch ex As Exception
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
      CreateTextFile("Errlog_WSSalt_" & mStatusCode.ToString & ".txt", mStrResponse)
    End Try
  End Sub

End Class
