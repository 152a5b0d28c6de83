Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form


    Private Sub RET_GetItem()
        Dim lFailed As Boolean
        Dim vTrans As SqlTransaction
        Dim dtJSon As New DataTable
        Dim vcenter As Integer = 1
        Dim drT As SqlDataReader
        Dim mCode As String = ""
        Dim mSChain As Boolean = False
        Dim mUrl As String
        Dim pDt As Date

        Dim citems As DataMember.Items

        Application.DoEvents()

        TimerAPI.Interval = mInterval

        Try
            Dim check As Boolean = CheckForInternetConnection()
            If check = False Then
                Exit Sub
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_RETItem_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try
            drT = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtItem'")
            If drT.HasRows Then
                drT.Read()
                pDt = Format(drT.Item("Dt1"), "dd-MMM-yyyy")
            Else
                pDt = CDate("01-Apr-2016")
            End If
            drT.Close()

            mUrl = "{" & Chr(34) & "lSuppName" & Chr(34) & ":" & Chr(34) & gBranchName & Chr(34) & "," & Chr(34) & "lDate" & Chr(34) & ":" & Chr(34) & Format(pDt, "dd-MMM-yyyy") & Chr(34) & "}"

            mStrResponse = methodRequest(mUrlWSGetItems, mUrl, "POST")
            Dim hasError As Boolean = CheckStatusErr()
            If hasError = True Then
                CreateTextFile("Errlog_RETItem_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If
            mjToken = JsonConvert.DeserializeObject(Of JToken)(mStrResponse)

            mjArr = mjToken.SelectToken("WSItemResult")

            mStrResponse = ""

            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then

                BackgroundWorker1.ReportProgress(mjArr.Count)
                Dim cItem As IList(Of DataMember.Items) = mjArr.ToObject(Of IList(Of DataMember.Items))

                mjobj = Nothing
                mjArr = Nothing
                mjToken = Nothing

                drT = gda.GetRecords("select isnull(mValue,'') as [mValue] from ModuleName where mCaption = " & Chr(39) & "ESMEMBER" & Chr(39) & "")
                If drT.HasRows Then
                    mSChain = True
                End If
                drT.Close()

                For Each citems In cItem
                    BackgroundWorker1.ReportProgress(100.0 / cItem.Count * vcenter)
                    Try
                        If db.State = ConnectionState.Closed Then Connect()

                        vTrans = db.BeginTransaction


                        drT = gda.GetRecords("select * from item with (nolock) where MatchedCodes=" & citems.Code, vTrans)
                        If drT.HasRows Then
                            mStrsql = "update item set Name = " & Chr(39) & citems.Name.ToString & Chr(39) _
                                & ",Compcode=" & citems.Compcode.ToString _
                                & ",Compname=" & Chr(39) & citems.Compname.ToString & Chr(39) _
                                & ",Pack=" & Chr(39) & citems.Pack.ToString & Chr(39) _
                                & ",Unit=" & citems.ChainUnit _
                                & ",Expiry=" & Chr(39) & citems.Expiry.ToString & Chr(39) _
                                & ",Generic=" & Chr(39) & citems.Generic.ToString & Chr(39) _
                                & ",Saltcode=" & citems.Saltcode.ToString _
                                & ",Scm1=" & citems.Scm1.ToString _
                                & ",Scm2=" & citems.Scm2.ToString _
                                & ",Saletype=" & citems.Saletype.ToString _
                                & ",status=" & Chr(39) & citems.Status.ToString & Chr(39) _
                                & ",vdt=" & Chr(39) & citems.Vdt.ToString & Chr(39) _
                                & ",Box=" & citems.Box.ToString _
                                & ",Fdis=" & Chr(39) & citems.FDis.ToString & Chr(39) _
                                & ",FDisP=" & Chr(39) & citems.FDisP.ToString & Chr(39) _
                                & ",Trimname=" & Chr(39) & citems.TrimName.ToString & Chr(39) _
                                & ",PresReq=" & Chr(39) & citems.PresReq.ToString & Chr(39) _
                                & ",Vat=" & citems.VAT.ToString _
                                & ",Margin=" & citems.Margin.ToString _
                                & ",MinQty=" & citems.MinQty.ToString _
                                & ",MaxQty=" & citems.MaxQty.ToString _
                                & ",ItCase=" & citems.ItCase.ToString _
                                & ",Pic=" & Chr(39) & citems.Pic.ToString & Chr(39) _
                                & ",TaxonMrp=" & Chr(39) & citems.TaxonMrp.ToString & Chr(39) _
                                & ",ScmPer=" & citems.ScmPer.ToString _
                                & ",VatonSrate=" & Chr(39) & citems.VATonSrate.ToString & Chr(39) _
                                & ",UnitType=" & citems.UnitType.ToString _
                                & ",DisContinue=" & Chr(39) & citems.DisContinue.ToString & Chr(39) _
                                & ",MfgBy=" & Chr(39) & citems.MfgBy.ToString & Chr(39) _
                                & ",MinGP=" & Chr(39) & citems.MinGP.ToString & Chr(39) _
                                & ",LockScm=" & Chr(39) & citems.LockScm.ToString & Chr(39) _
                                & ",FullName=" & Chr(39) & citems.FullName.ToString & Chr(39) _
                                & ",AbrvName=" & Chr(39) & citems.AbrvName.ToString & Chr(39) _
                                & ",UPCCode=" & Chr(39) & citems.UPCCode.ToString & Chr(39) _
                                & ",RackNo=" & Chr(39) & citems.RackNo.ToString & Chr(39) _
                                & ",SBU=" & citems.SBU.ToString _
                                & ",LockBilling=" & Chr(39) & citems.LockBilling.ToString & Chr(39) _
                                & ",CompUPC=" & Chr(39) & citems.CompUPC.ToString & Chr(39) _
                                & ",ItemType=" & Chr(39) & citems.ItemType.ToString & Chr(39) _
                                & ",UserId=" & Chr(39) & citems.UserID.ToString & Chr(39) _
                                & ",Name1=" & Chr(39) & citems.Name1.ToString & Chr(39) _
                                & ",Name2=" & Chr(39) & citems.Name2.ToString & Chr(39) _
                                & ",Name3=" & Chr(39) & citems.Name3.ToString & Chr(39) _
                                & ",Name4=" & Chr(39) & citems.Name4.ToString & Chr(39) _
                                & ",Name5=" & Chr(39) & citems.Name5.ToString & Chr(39) _
                                & ",Flag=" & Chr(39) & citems.Flag.ToString & Chr(39) _
                                & ",ItemGroup=" & Chr(39) & citems.ItemGroup.ToString & Chr(39) _
                                & ",Substitute=" & Chr(39) & citems.Substitute.ToString & Chr(39) _
                                & ",Iweight=-1" _
                                & ",HSNCode=" & Chr(39) & citems.HSNCode.ToString & Chr(39) _
                                & ",IGST=" & citems.IGST.ToString _
                                & ",CGST=" & citems.CGST.ToString _
                                & ",SGST=" & citems.SGST.ToString _
                                & ",Strength=" & Chr(39) & citems.Strength.ToString & Chr(39) _
                                & ",saltcode1=" & citems.Saltcode1.ToString _
                                & ",Strength1=" & Chr(39) & citems.Strength1.ToString & Chr(39) _
                                & ",saltcode2=" & citems.Saltcode2.ToString _
                                & " ,Strength2=" & Chr(39) & citems.Strength2.ToString & Chr(39) _
                                & ",saltcode3=" & citems.Saltcode3.ToString _
                                & ",Strength3=" & Chr(39) & citems.Strength3.ToString & Chr(39) _
                                & ",Saltcode4=" & citems.Saltcode4.ToString _
                                & ",Strength4=" & Chr(39) & citems.Strength4.ToString & Chr(39) _
                                & ",Saltcode5=" & citems.Saltcode5.ToString _
                                & ",Strength5=" & Chr(39) & citems.Strength5.ToString & Chr(39) _
                                & ",MaxInvQty=" & citems.MaxInvQty.ToString _
                                & ",ScmFrom=" & Chr(39) & citems.ScmFrom.ToString & Chr(39) _
                                & ",ScmTo=" & Chr(39) & citems.ScmTo.ToString & Chr(39) _
                                & ",CurrentScm=" & Chr(39) & citems.CurrentScm.ToString & Chr(39) _
                                & ",ChainUnit=" & citems.ChainUnit _
                                & ",ItemCat=" & citems.ItemCat _
                                & " where MatchedCodes = " & citems.Code

                            drT.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, vTrans)
                        Else
                            drT.Close()
                            mCode = gda.GetRecordsCount("select isnull(max(code),0) + 1 from item", vTrans)

                            mStrsql = "Insert into Item (code,Barcode,name,Compcode,Compname,Pack,Unit,Expiry,Generic,Saltcode,Prate,Srate,Saletype,Wsrate,status,Vdt,splrate,Mrp,Box,FDis,FDisP,TrimName,PresReq,VAT,Margin,MinQty,MaxQty,ItCase,TRate,Pic,TaxonMrp,ScmPer,IWeight,VATonSrate,UnitType,DisContinue,MfgBy,MinGP,LockScm,FullName,CostWFQ,AbrvName,UPCCode,RackNo,SBU,LockBilling,CompUPC,ItemType,UserID,Name1,Name2,Name3,Name4,Name5,Flag,ItemGroup,Costrate,substitute,division,HSNCode,IGST,CGST,SGST,Strength,saltcode1,Strength1,saltcode2,Strength2,saltcode3,Strength3,Saltcode4,Strength4,Saltcode5,Strength5,MaxInvQty,ScmFrom,ScmTo,CurrentScm,ChainUnit,MatchedCodes,ItemCat) " _
                                    & "values( " & mCode _
                                    & "," & Chr(39) & citems.Barcode.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.Name.ToString & Chr(39) _
                                    & "," & citems.Compcode.ToString _
                                    & "," & Chr(39) & citems.Compname.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.Pack.ToString & Chr(39) _
                                    & "," & citems.ChainUnit _
                                    & "," & Chr(39) & citems.Expiry.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.Generic.ToString & Chr(39) _
                                    & "," & citems.Saltcode.ToString _
                                    & "," & citems.Prate.ToString _
                                    & "," & citems.Srate.ToString _
                                    & "," & citems.Saletype.ToString _
                                    & "," & citems.Wsrate.ToString _
                                    & "," & Chr(39) & citems.Status.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.Vdt.ToString & Chr(39) _
                                    & "," & citems.Splrate.ToString _
                                    & "," & citems.Mrp.ToString _
                                    & "," & citems.Box.ToString _
                                    & "," & Chr(39) & citems.FDis.ToString & Chr(39) _
                                    & "," & citems.FDisP.ToString _
                                    & "," & Chr(39) & citems.TrimName.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.PresReq.ToString & Chr(39) _
                                    & "," & citems.VAT.ToString _
                                    & "," & citems.Margin.ToString _
                                    & "," & citems.MinQty.ToString _
                                    & "," & citems.MaxQty.ToString _
                                    & "," & citems.ItCase.ToString _
                                    & "," & citems.TRate.ToString _
                                    & "," & Chr(39) & citems.Pic.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.TaxonMrp.ToString & Chr(39) _
                                    & "," & citems.ScmPer.ToString _
                                    & "," & citems.IWeight.ToString _
                                    & "," & Chr(39) & citems.VATonSrate.ToString & Chr(39) _
                                    & "," & citems.UnitType.ToString _
                                    & "," & Chr(39) & citems.DisContinue.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.MfgBy.ToString & Chr(39) _
                                    & "," & citems.MinGP.ToString _
                                    & "," & Chr(39) & citems.LockScm.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.FullName.ToString & Chr(39) _
                                    & "," & citems.CostWFQ.ToString _
                                    & "," & Chr(39) & citems.AbrvName.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.UPCCode.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.RackNo.ToString & Chr(39) _
                                    & "," & citems.SBU.ToString _
                                    & "," & Chr(39) & citems.LockBilling.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.CompUPC.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.ItemType.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.UserID.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.Name1.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.Name2.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.Name3.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.Name4.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.Name5.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.Flag.ToString & Chr(39) _
                                    & "," & citems.ItemGroup.ToString _
                                    & "," & citems.Costrate.ToString _
                                    & "," & Chr(39) & citems.Substitute.ToString & Chr(39) _
                                    & "," & Chr(39) & "00" & Chr(39) _
                                    & "," & Chr(39) & citems.HSNCode.ToString & Chr(39) _
                                    & "," & citems.IGST.ToString _
                                    & "," & citems.CGST.ToString _
                                    & "," & citems.SGST.ToString _
                                    & "," & Chr(39) & citems.Strength.ToString & Chr(39) _
                                    & "," & citems.Saltcode1.ToString _
                                    & "," & Chr(39) & citems.Strength1.ToString & Chr(39) _
                                    & "," & citems.Saltcode2.ToString _
                                    & "," & Chr(39) & citems.Strength2.ToString & Chr(39) _
                                    & "," & citems.Saltcode3.ToString _
                                    & "," & Chr(39) & citems.Strength3.ToString & Chr(39) _
                                    & "," & citems.Saltcode4.ToString _
                                    & "," & Chr(39) & citems.Strength4.ToString & Chr(39) _
                                    & "," & citems.Saltcode5.ToString _
                                    & "," & Chr(39) & citems.Strength5.ToString & Chr(39) _
                                    & "," & citems.MaxInvQty.ToString _
                                    & "," & Chr(39) & citems.ScmFrom.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.ScmTo.ToString & Chr(39) _
                                    & "," & Chr(39) & citems.CurrentScm.ToString & Chr(39) _
                                    & "," & citems.ChainUnit _
                                    & "," & citems.Code _
                                    & "," & citems.ItemCat _
                                    & ")"
                            gda.InsertUpdateDeleteRecord(mStrsql, vTrans)
                        End If

                        vTrans.Commit()
                    Catch ex As Exception
                        lFailed = True
                        If drT IsNot Nothing Then drT.Close()
                        If IsDBNull(vTrans) = False Then
                            If vTrans IsNot Nothing AndAlso vTrans.Connection IsNot Nothing Then vTrans.Rollback()
                            CreateTextFile("Errlog_RETItem_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                    vcenter += 1
                Next

                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtItem'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtItem','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If

            End If

        Catch ex As Exception
            CreateTextFile("Errlog_RETItem_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

    Private Sub RET_GetMasters()
        Dim lFailed As Boolean
        Dim vTrans As SqlTransaction
        Dim dtJSon As New DataTable
        Dim vcenter As Integer = 1
        Dim drT As SqlDataReader
        Dim pDt As Date
        Dim mCode As String = ""
        Dim mUrl As String

        Dim cMaster As DataMember.Master

        Application.DoEvents()

        TimerAPI.Interval = mInterval

        Try
            Dim check As Boolean = CheckForInternetConnection()
            If check = False Then
                Exit Sub
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_RETMaster_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try
            drT = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtMaster'")
            If drT.HasRows Then
                drT.Read()
                pDt = Format(drT.Item("Dt1"), "dd-MMM-yyyy")
            Else
                pDt = CDate("01-Apr-2016")
            End If
            drT.Close()


            mUrl = "{" & Chr(34) & "lSuppName" & Chr(34) & ":" & Chr(34) & gBranchName & Chr(34) & "," & Chr(34) & "lDate" & Chr(34) & ":" & Chr(34) & Format(pDt, "dd-MMM-yyyy") & Chr(34) & "," & Chr(34) & "lSlcd" & Chr(34) & ":" & Chr(34) & mCode & Chr(34) & "}"

            mStrResponse = methodRequest(mUrlWSGetMaster, mUrl, "POST")
            Dim hasError As Boolean = CheckStatusErr()
            If hasError = True Then
                CreateTextFile("Errlog_RETMaster_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("WSMasterResult")


            mStrResponse = ""

            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then

                Dim cMaterList As IList(Of DataMember.Master) = mjArr.ToObject(Of IList(Of DataMember.Master))

                BackgroundWorker1.ReportProgress(mjArr.Count)

                mjobj = Nothing
                mjArr = Nothing

                For Each cMaster In cMaterList
                    BackgroundWorker1.ReportProgress(100.0 / cMaterList.Count * vcenter)
                    Try
                        If db.State = ConnectionState.Closed Then Connect()

                        vTrans = db.BeginTransaction

                        drT = gda.GetRecords("select * from master with (nolock) where code=" & cMaster.Code, vTrans)
                        If drT.HasRows Then
                            mStrsql = "update Master set Name = " & Chr(39) & cMaster.Name & Chr(39) _
                                      & ",Altercode = " & Chr(39) & cMaster.Altercode & Chr(39) _
                                      & ",Address=" & Chr(39) & cMaster.Address & Chr(39) _
                                      & ",Address1=" & Chr(39) & cMaster.Address1 & Chr(39) _
                                      & ",Address2=" & Chr(39) & cMaster.Address2 & Chr(39) _
                                      & ",Mobile=" & Chr(39) & cMaster.Mobile & Chr(39) _
                                      & ",Email=" & Chr(39) & cMaster.Email & Chr(39) _
                                      & ",Status=" & Chr(39) & cMaster.Status & Chr(39) _
                                      & ",TrimName=" & Chr(39) & cMaster.TrimName & Chr(39) _
                                      & ",Telephone=" & Chr(39) & cMaster.Telephone & Chr(39) _
                                      & ",Telephone1=" & Chr(39) & cMaster.Telephone1 & Chr(39) _
                                      & ",Transport=" & Chr(39) & cMaster.Transport & Chr(39) _
                                      & ",LockDate=" & Chr(39) & cMaster.LockDate & Chr(39) _
                                      & ",Under=" & cMaster.Under _
                                      & ",BranchCode=" & Chr(39) & cMaster.BranchCode & Chr(39) _
                                      & ",mastertype=" & Chr(39) & cMaster.MasterType & Chr(39) _
                                      & ",MonthlyTarget=" & cMaster.MonthlyTarget _
                                      & ",FldDec1=" & cMaster.FldDec1 _
                                      & ",FldDec2=" & cMaster.FldDec2 _
                                      & ",SyncTag=" & Chr(39) & Chr(39) _
                                      & ",IGST=" & cMaster.IGST _
                                      & ",CGST=" & cMaster.CGST _
                                      & ",SGST=" & cMaster.SGST _
                                      & " where code = " & cMaster.Code
                        Else
                            mStrsql = "Insert into Master (Code,Name,Altercode,Slcd,Address,Address1,Address2,Mobile,Email,Status,TrimName,Telephone,Telephone1,Transport,LockDate,Under,BranchCode,mastertype,MonthlyTarget,FldDec1,FldDec2,IGST,CGST,SGST) " _
                                & "values( " & cMaster.Code _
                                & "," & Chr(39) & cMaster.Name & Chr(39) _
                                & "," & Chr(39) & cMaster.Altercode & Chr(39) _
                                & "," & Chr(39) & cMaster.Slcd & Chr(39) _
                                & "," & Chr(39) & cMaster.Address & Chr(39) _
                                & "," & Chr(39) & cMaster.Address1 & Chr(39) _
                                & "," & Chr(39) & cMaster.Address2 & Chr(39) _
                                & "," & Chr(39) & cMaster.Mobile & Chr(39) _
                                & "," & Chr(39) & cMaster.Email & Chr(39) _
                                & "," & Chr(39) & cMaster.Status & Chr(39) _
                                & "," & Chr(39) & cMaster.TrimName & Chr(39) _
                                & "," & Chr(39) & cMaster.Telephone & Chr(39) _
                                & "," & Chr(39) & cMaster.Telephone1 & Chr(39) _
                                & "," & Chr(39) & cMaster.Transport & Chr(39) _
                                & "," & Chr(39) & cMaster.LockDate & Chr(39) _
                                & "," & cMaster.Under _
                                & "," & Chr(39) & cMaster.BranchCode & Chr(39) _
                                & "," & Chr(39) & cMaster.MasterType & Chr(39) _
                                & "," & cMaster.MonthlyTarget _
                                & "," & cMaster.FldDec1 _
                                & "," & cMaster.FldDec2 _
                                & "," & cMaster.IGST _
                                & "," & cMaster.CGST _
                                & "," & cMaster.SGST _
                                & ")"
                        End If
                        drT.Close()
                        gda.InsertUpdateDeleteRecord(mStrsql, vTrans)
                        vTrans.Commit()

                    Catch ex As Exception
                        lFailed = True
                        If drT IsNot Nothing Then drT.Close()
                        If IsDBNull(vTrans) = False Then
                            If vTrans IsNot Nothing AndAlso vTrans.Connection IsNot Nothing Then vTrans.Rollback()
                            CreateTextFile("Errlog_RETMaster_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                    vcenter += 1
                Next

                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtMaster'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtMaster','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If

            End If

        Catch ex As Exception
            CreateTextFile("Errlog_RETMaster_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

End Class
