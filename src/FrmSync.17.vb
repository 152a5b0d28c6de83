Imports System.ComponentModel
Imports Newtonsoft.Json.Linq
Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

#Region "    W  S    -- A P I   Account Slcd GL Master"
    Private Sub WS_GetSL_GL()
        Dim lFailed As Boolean
        Dim pCnt As Integer = 0
        Dim mExCnt = 1

        Dim mGrpCode As Integer

        Application.DoEvents()

        TimerAPI.Interval = mInterval
        Try
            If Not CheckForInternetConnection() Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_SLGL_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try


        Dim sdt As Date

        Try
            Dim da As SqlClient.SqlDataReader
            da = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtAcmSLGL'")
            If da.HasRows = True Then
                da.Read()
                sdt = Format(da("Dt1"), "dd-MMM-yyyy")
                mLastAcmSyncDt = Format(da("Dt1"), "dd-MMM-yyyy")
            Else
                sdt = "01-Apr-2016"
                mLastAcmSyncDt = "01-Apr-2016"
            End If
            da.Close()

            'note: date format should be in dd-MMM-yyyy
            Dim mjsonQueryString As String
            mjsonQueryString = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(sdt, "dd-MMM-yyyy") & """}"

            mStrResponse = methodRequest(mUrlWSGetSl_Gl, mjsonQueryString, "POST")
            If CheckStatusErr() Then
                CreateTextFile("Errlog_SLGL_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("AcmSLGLResult")
            If (Not mStrResponse Is Nothing) And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then

                BackgroundWorker1.ReportProgress(mjArr.Count)

                Dim mListAcm As IList(Of DataMember.WS_Acm) = mjArr.ToObject(Of IList(Of DataMember.WS_Acm))()
                For Each itm As DataMember.WS_Acm In mListAcm
                    mGrpCode = 0
                    BackgroundWorker1.ReportProgress(((100 / mjArr.Count) * mExCnt))

                    Dim t As SqlClient.SqlTransaction
                    Try


                        If db.State = ConnectionState.Closed Then Connect()
                        t = db.BeginTransaction
                        If itm.Groupcode <> "" Then
                            mGrpCode = gda.GetRecordsCount("select code from GroupMst with(nolock) where AlterCode='" & itm.Groupcode & "'", t)
                        End If

                        'check Table
                        Dim drCheck As SqlClient.SqlDataReader
                        drCheck = gda.GetRecords("select * from acm with (nolock) where altercode='" & itm.Altercode & "' and slcd='" & itm.Slcd & "'", t)
                        If drCheck.HasRows = True Then
                            'Update 
                            mStrsql = "update acm set Name = '" & itm.Name & "',Groupcode=" & mGrpCode & ",Type='" & itm.Type & "',Stax='" & itm.Stax & "',Status='" & itm.Status _
                                & "',SysRec='" & itm.SysRec & "',CreditCard='" & itm.CreditCard _
                                & "',TrimName='" & itm.TrimName & "',Address='" & itm.Address & "',Address1='" & itm.Address1 & "',Address2='" & itm.Address2 _
                                & "',telephone='" & itm.Telephone & "',telephone1='" & itm.Telephone1 & "',Mobile='" & itm.Mobile & "',EMail='" & itm.EMail & "',Creditsale='" & itm.Creditsale _
                                & "',DLNO='" & itm.DLNO & "',LSTNO='" & itm.LSTNO & "',CSTNO='" & itm.CSTNO & "',TIN='" & itm.TIN & "',statecode='" & itm.StateCode _
                                & "',Mday='" & itm.Mday & "',Bday=" & itm.Bday & ",Aday='" & itm.Aday & "',Sbtype='" & itm.Sbtype & "',Wr='" & itm.Wr & "',BANK='" & itm.BANK & "',Branch='" & itm.Branch & "',Closed='" & itm.Closed _
                                & "',ContactPerson1='" & itm.ContactPerson1 & "',ContactPerson2='" & itm.ContactPerson2 & "',Contact1Mobile='" & itm.Contact1Mobile & "',Contact2Mobile='" & itm.Contact2Mobile & "',Pan='" & itm.PAN & "',WholeSale='" & itm.WholeSale _
                                & "',CrLimit=" & itm.CrLimit & ",Remarks='" & itm.Remarks & "',CreditCardNo='" & itm.CreditCardNo & "',RnCn='" & itm.RnCn & "',RnDis=" & itm.RnDis & ",CnDisB=" & itm.CnDisB & ",CnDisE=" & itm.CnDisE _
                                & ",Panel='" & itm.Panel & "',Flag='" & itm.Flag & "',Margin=" & itm.Margin & ",Ward=" & itm.Ward _
                                & ",VatOnBrExp='" & itm.VatOnBrExp & "',VisitDays='" & itm.VisitDays & "',BeRateOn='" & itm.BeRateOn & "',NetScm='" & itm.NetScm & "',Stocktrf='" & itm.Stocktrf _
                                & "',VatonDis='" & itm.VatonDis & "',SalePur='" & itm.SalePur & "',AddScmPer=" & itm.AddScmPer & ",PurRateInc='" & itm.PurRateInc & "',InvFormat=" & itm.InvFormat _
                                & ",RootCode=" & itm.RootCode & ",MaxOSAmt=" & itm.MaxOSAmt & ",MaxInvAmt=" & itm.MaxInvAmt & ",mValid='" & itm.MValid & "',TaxAfterDis='" & itm.TaxAfterDis _
                                & "',ChqClearType='" & itm.ChqClearType & "',ScmAfterDis='" & itm.ScmAfterDis & "',SRateMargin=" & itm.SRateMargin & ",SaleBrExpMsg='" & itm.SaleBrExpMsg & "',MaxLimitOn='" & itm.MaxLimitOn _
                                & "',Address3='" & itm.Address3 & "',Address4='" & itm.Address4 & "',Address5='" & itm.Address5 & "',Wrtype='" & itm.Wrtype & "',NOILimit=" & itm.NOILimit & ",MTag='" & itm.MTag & "',CrLimitLock=" & itm.CrLimitLock & ",AutoNetRate='" & itm.AutoNetRate & "',DLNO1='" & itm.DLNO1 & "',LorC='" & itm.LorC _
                                & "',Dis=" & itm.Dis & ",Sequence=" & itm.Sequence & ",CCcharges=" & itm.CCcharges & ",SRRepl='" & itm.SRRepl & "',BeRateOnRN='" & itm.BeRateOnRN & "',BrExpLockAmtPer=" & itm.BrExpLockAmtPer _
                                & ",BrExpLockAP='" & itm.BrExpLockAP & "',BrExpLockNoOfInv=" & itm.BrExpLockNoOfInv & ",CentCode=" & itm.CentCode & ",TemplateID=" & itm.TemplateID & ",PwdProtect='" & itm.PwdProtect & "',InvExport='" & itm.InvExport _
                                & "',InvPrintOrder='" & itm.InvPrintOrder & "',CostCentre='" & itm.CostCentre & "',DLExpiry='" & itm.DLExpiry & "',AbrvName='" & itm.AbrvName _
                                & "',CustID='" & itm.CustID & "',OpDate='" & itm.OpDate & "',BillRefReq='" & itm.BillRefReq & "',IFSC='" _
                                & itm.IFSC & "',Name2A2B='" & itm.Name2A2B & "',UPC='" & itm.UPC & "',UserId='" & itm.UserID & "',SyncNo=" & itm.SyncNo & ",Abop_Trf=" & itm.Abop_Trf & ",MiscSettings='" & itm.MiscSettings & "',CompID=" & itm.CompID & ",Group_No='" & itm.Group_No & "',Centtaxdis='" & itm.CenttaxDis & "',Serieslock='" & itm.SeriesLock & "',HOcode=" & itm.Code _
                                         & ",Ref='" & itm.Ref & "',SyncTag='',SchemeType='" & itm.SchemeType & "',GSTNo='" & itm.GSTNo & "' where altercode = '" & itm.Altercode & "' and slcd='" & itm.Slcd & "'"
                            drCheck.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, t)
                        Else
                            Dim mAcmCode As Long = gda.GetRecordsCount("select isnull(max(code),0) + 1 from acm", t)
                            mStrsql = "Insert into acm(Code,Altercode,Slcd,Groupcode,Name,Type,Stax,Status,SysRec,CreditCard" _
                                & ",TrimName,Address,Address1,Address2,telephone,Telephone1,Mobile,EMail,Creditsale" _
                                & ",DLNO,LSTNO,CSTNO,TIN,Mday,Bday,Aday,Sbtype,Wr,BANK,Branch,Closed,ContactPerson1,ContactPerson2,Contact1Mobile,Contact2Mobile,PAN,WholeSale,CrLimit,Remarks" _
                                & ",CreditCardNo,RnCn,RnDis,CnDisB,CnDisE,Panel,Flag,margin,Ward, VatOnBrExp" _
                                & ",VisitDays,BeRateOn,NetScm,Stocktrf,VatonDis,SalePur,AddScmPer,PurRateInc" _
                                & ",InvFormat,RootCode,MaxOSAmt,MaxInvAmt,MaxOSInv,mValid,TaxAfterDis,ChqClearType,ScmAfterDis,SRateMargin,SaleBrExpMsg,MaxLimitOn" _
                                & ",Address3,Address4,Address5,Wrtype,NOILimit,MTag,CrLimitLock,AutoNetRate,DLNO1,LorC,Dis,Sequence,CCcharges" _
                                & ",SRRepl,BeRateOnRN,BrExpLockAmtPer,BrExpLockAP,BrExpLockNoOfInv,CentCode,SyncTag,TemplateID,PwdProtect" _
                                & ",InvExport,InvPrintOrder,CostCentre,DLExpiry,AbrvName,CustID,OpDate,CustGroup,BillRefReq,IFSC" _
                                & ",Name2A2B,UPC,UserID,SyncNo,Abop_Trf,MiscSettings" _
                                & ",CompID,Group_No,Centtaxdis,Serieslock,BranchCode,HOCode,sman,area,route,statecode,TrfAc,Ref,SchemeType,DisOnTSR,TaxRetInv,GSTNo)values( " _
                                & mAcmCode & ",'" & itm.Altercode & "','" & itm.Slcd & "'," & mGrpCode & ",'" & itm.Name & "','" & itm.Type & "'," & itm.Stax & ",'" & itm.Status & "','" & itm.SysRec & "','" _
                                & itm.CreditCard & "','" & itm.TrimName & "','" & itm.Address & "','" & itm.Address1 & "','" & itm.Address2 & "','" & itm.Telephone & "','" & itm.Telephone1 & "','" & itm.Mobile & "','" & itm.EMail & "','" & itm.Creditsale & "','" & itm.DLNO & "','" & itm.LSTNO & "','" & itm.CSTNO & "','" _
                                & itm.TIN & "','" & itm.Mday & "'," & itm.Bday & "," & itm.Aday & ",'" & itm.Sbtype & "','" & itm.Wr & "','" & itm.BANK & "','" & itm.Branch & "','" & itm.Closed & "','" & itm.ContactPerson1 & "','" & itm.ContactPerson2 & "','" & itm.Contact1Mobile & "','" & itm.Contact2Mobile & "','" & itm.PAN & "','" & itm.WholeSale & "'," & itm.CrLimit & ",'" & itm.Remarks & "','" _
                                & itm.CreditCardNo & "','" & itm.RnCn & "'," & itm.RnDis & "," & itm.CnDisB & "," & itm.CnDisE & ",'" & itm.Panel & "','" & itm.Flag & "'," & itm.Margin & "," & itm.Ward & ",'" & itm.VatOnBrExp & "','" _
                                & itm.VisitDays & "','" & itm.BeRateOn & "','" & itm.NetScm & "','" & itm.Stocktrf & "','" & itm.VatonDis & "','" & itm.SalePur & "'," & itm.AddScmPer & ",'" & itm.PurRateInc & "'," & itm.InvFormat & "," _
                                & itm.RootCode & "," & itm.MaxOSAmt & "," & itm.MaxInvAmt & "," & itm.MaxOSInv & ",'" & itm.MValid & "','" & itm.TaxAfterDis & "','" & itm.ChqClearType & "','" & itm.ScmAfterDis & "'," & itm.SRateMargin & ",'" & itm.SaleBrExpMsg & "','" & itm.MaxLimitOn & "','" & itm.Address3 & "','" & itm.Address4 & "','" & itm.Address5 & "','" & itm.Wrtype & "'," & itm.NOILimit & ",'" _
                                & itm.MTag & "'," & itm.CrLimitLock & ",'" & itm.AutoNetRate & "','" & itm.DLNO1 & "','" & itm.LorC & "'," & itm.Dis & "," & itm.Sequence & "," & itm.CCcharges & ",'" & itm.SRRepl & "','" & itm.BeRateOnRN & "'," & itm.BrExpLockAmtPer & ",'" & itm.BrExpLockAP & "'," & itm.BrExpLockNoOfInv & "," & itm.CentCode & ",'" _
                                & itm.SyncTag & "'," & itm.TemplateID & ",'" & itm.PwdProtect & "','" & itm.InvExport & "','" & itm.InvPrintOrder & "','" & itm.CostCentre & "','" & itm.DLExpiry & "','" & itm.AbrvName & "','" & itm.CustID & "','" & itm.OpDate & "'," & itm.CustGroup & ",'" & itm.BillRefReq & "','" & itm.IFSC & "','" _
                                & itm.Name2A2B & "','" & itm.UPC & "','" & itm.UserID & "'," & itm.SyncNo & "," & itm.Abop_Trf & ",'" & itm.MiscSettings & "'," & itm.CompID & ",'" & itm.Group_No & "','" & itm.CenttaxDis & "','" & itm.SeriesLock & "','" & itm.BranchCode & "'," & itm.Code & ",0,0,0,'" & itm.StateCode & "','','" & itm.Ref & "','" & itm.SchemeType & "','N','R','" & itm.GSTNo & "')"

                            drCheck.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, t)

                            gda.InsertUpdateDeleteRecord("insert into acmextra (code,slcd,HoCode) values (" & mAcmCode & ",'" & itm.Slcd & "'," & itm.Code & ")", t)
                        End If

                        t.Commit()
                    Catch ex As Exception
                        lFailed = True
                        If Not IsDBNull(t) Then
                            If t IsNot Nothing AndAlso t.Connection IsNot Nothing Then t.Rollback()
                            CreateTextFile("Errlog_SLGL_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                    mExCnt = mExCnt + 1
                Next
                gda.InsertUpdateDeleteRecord("update acm set dlexpiry = null where dlexpiry <= '31-Dec-2015'")
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtAcmSLGL'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtAcmSLGL','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If

            End If
        Catch ex As Exception
            CreateTextFile("Errlog_SLGL_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

    End Sub
#End Region


End Class
