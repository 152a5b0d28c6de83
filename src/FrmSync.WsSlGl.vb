Imports System.ComponentModel
Imports Newtonsoft.Json.Linq
Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

#Region "    W  S    -- A P I   Account Slcd GL Master"
    ''' <summary>
    ''' Pulls account records changed since LastSyncDtAcmSLGL and maps each record's group AlterCode
    ''' to a local GroupMst code. Each record is then upserted into acm by altercode plus slcd. A
    ''' new account also gets an acmextra row in the same transaction.
    ''' </summary>
    Private Sub WS_GetSL_GL()
        Dim lFailed As Boolean
        ' Counts records from 1 to turn each position into a progress percentage.
        Dim mExCnt = 1

        ' Holds the local group code, which is written into the SQL as a number. It is 0 when a
        ' record has no group.
        Dim mGrpCode As Integer

        Application.DoEvents()

        TimerAPI.Interval = mInterval
        Try
            ' With no connection the method returns early and the date is kept. A throwing check
            ' is only logged, and the method carries on.
            If Not CheckForInternetConnection() Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_SLGL_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try


        ' Holds the date sent to the service, taken from the stored sync date.
        Dim sdt As Date

        Try
            Dim da As SqlClient.SqlDataReader
            da = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtAcmSLGL'")
            If da.HasRows = True Then
                da.Read()
                sdt = Format(da("Dt1"), "dd-MMM-yyyy")
                ' The same date is also kept in the form field mLastAcmSyncDt on each run that
                ' reaches this read.
                mLastAcmSyncDt = Format(da("Dt1"), "dd-MMM-yyyy")
            Else
                ' With no stored date, the first run asks for everything since this fixed date.
                sdt = "01-Apr-2016"
                mLastAcmSyncDt = "01-Apr-2016"
            End If
            da.Close()

            'note: date format should be in dd-MMM-yyyy
            Dim mjsonQueryString As String
            ' The body holds the branch name and date only. The service returns accounts of every
            ' slcd.
            mjsonQueryString = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(sdt, "dd-MMM-yyyy") & """}"

            mStrResponse = methodRequest(mUrlWSGetSl_Gl, mjsonQueryString, "POST")
            ' An error status logs the raw response under a file name holding the code, and leaves
            ' the sync date as it was.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_SLGL_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            ' A missing AcmSLGLResult key makes the Count test throw, which lands in the outer
            ' Catch.
            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("AcmSLGLResult")
            ' Here mStrResponse is not cleared first. Records are applied only for a 2xx status
            ' and a non-empty array.
            If (Not mStrResponse Is Nothing) And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then

                ' This first report carries the record count, not a percentage.
                BackgroundWorker1.ReportProgress(mjArr.Count)

                ' mjArr stays set through the loop because the percentage below reads its Count.
                Dim mListAcm As IList(Of DataMember.WS_Acm) = mjArr.ToObject(Of IList(Of DataMember.WS_Acm))()
                For Each itm As DataMember.WS_Acm In mListAcm
                    ' Reset for each record, so a blank Groupcode stores 0 rather than the
                    ' previous record's group.
                    mGrpCode = 0
                    ' For example, with 4 records the reports are 25, 50, 75 and 100.
                    BackgroundWorker1.ReportProgress(((100 / mjArr.Count) * mExCnt))

                    Dim t As SqlClient.SqlTransaction
                    Try


                        If db.State = ConnectionState.Closed Then Connect()
                        ' Each record gets its own transaction, so one failure undoes only that
                        ' record.
                        t = db.BeginTransaction
                        If itm.Groupcode <> "" Then
                            ' The group lookup runs inside the same transaction, and its result is
                            ' used as the local group code.
                            mGrpCode = GetAcmLookup("select code from GroupMst with(nolock) where AlterCode=@p0", t, itm.Groupcode)
                        End If

                        ' @p0 on: the fields below, in the order they first appear in the update.
                        Dim lValues() As Object = {itm.Name, itm.Type, itm.Stax, itm.Status, itm.SysRec, itm.CreditCard, itm.TrimName, itm.Address, itm.Address1,
                            itm.Address2, itm.Telephone, itm.Telephone1, itm.Mobile, itm.EMail, itm.Creditsale, itm.DLNO, itm.LSTNO, itm.CSTNO,
                            itm.TIN, itm.StateCode, itm.Mday, itm.Bday, itm.Aday, itm.Sbtype, itm.Wr, itm.BANK, itm.Branch, itm.Closed,
                            itm.ContactPerson1, itm.ContactPerson2, itm.Contact1Mobile, itm.Contact2Mobile, itm.PAN, itm.WholeSale, itm.CrLimit,
                            itm.Remarks, itm.CreditCardNo, itm.RnCn, itm.RnDis, itm.CnDisB, itm.CnDisE, itm.Panel, itm.Flag, itm.Margin, itm.Ward,
                            itm.VatOnBrExp, itm.VisitDays, itm.BeRateOn, itm.NetScm, itm.Stocktrf, itm.VatonDis, itm.SalePur, itm.AddScmPer,
                            itm.PurRateInc, itm.InvFormat, itm.RootCode, itm.MaxOSAmt, itm.MaxInvAmt, itm.MValid, itm.TaxAfterDis,
                            itm.ChqClearType, itm.ScmAfterDis, itm.SRateMargin, itm.SaleBrExpMsg, itm.MaxLimitOn, itm.Address3, itm.Address4,
                            itm.Address5, itm.Wrtype, itm.NOILimit, itm.MTag, itm.CrLimitLock, itm.AutoNetRate, itm.DLNO1, itm.LorC, itm.Dis,
                            itm.Sequence, itm.CCcharges, itm.SRRepl, itm.BeRateOnRN, itm.BrExpLockAmtPer, itm.BrExpLockAP, itm.BrExpLockNoOfInv,
                            itm.CentCode, itm.TemplateID, itm.PwdProtect, itm.InvExport, itm.InvPrintOrder, itm.CostCentre, itm.DLExpiry,
                            itm.AbrvName, itm.CustID, itm.OpDate, itm.BillRefReq, itm.IFSC, itm.Name2A2B, itm.UPC, itm.UserID, itm.SyncNo,
                            itm.Abop_Trf, itm.MiscSettings, itm.CompID, itm.Group_No, itm.CenttaxDis, itm.SeriesLock, itm.Code, itm.Ref,
                            itm.SchemeType, itm.GSTNo, itm.Altercode, itm.Slcd, itm.MaxOSInv, itm.SyncTag, itm.CustGroup, itm.BranchCode}
                        'check Table
                        Dim drCheck As SqlClient.SqlDataReader
                        ' The match key is altercode plus slcd, so the same altercode under
                        ' another slcd is a separate account. NewCommand binds any Nothing value
                        ' as an empty string.
                        drCheck = NewCommand("select * from acm with (nolock) where altercode=@p0 and slcd=@p1", t, itm.Altercode, itm.Slcd).ExecuteReader()
                        ' The update binds @p0 through @p110 from the array. itm.Code (@p105)
                        ' lands in HOcode, Groupcode is literal text, and SyncTag is cleared.
                        ' MaxOSInv, CustGroup and BranchCode (@p111 to @p114) are not changed.
                        If drCheck.HasRows = True Then
                            'Update 
                            mStrsql = "update acm set Name = @p0,Groupcode=" & mGrpCode & ",Type=@p1,Stax=@p2,Status=@p3,SysRec=@p4,CreditCard=@p5,TrimName=@p6,Address=@p7,Address1=@p8," _
                                & "Address2=@p9,telephone=@p10,telephone1=@p11,Mobile=@p12,EMail=@p13,Creditsale=@p14,DLNO=@p15," _
                                & "LSTNO=@p16,CSTNO=@p17,TIN=@p18,statecode=@p19,Mday=@p20,Bday=@p21,Aday=@p22,Sbtype=@p23,Wr=@p24," _
                                & "BANK=@p25,Branch=@p26,Closed=@p27,ContactPerson1=@p28,ContactPerson2=@p29,Contact1Mobile=@p30," _
                                & "Contact2Mobile=@p31,Pan=@p32,WholeSale=@p33,CrLimit=@p34,Remarks=@p35,CreditCardNo=@p36,RnCn=@p37," _
                                & "RnDis=@p38,CnDisB=@p39,CnDisE=@p40,Panel=@p41,Flag=@p42,Margin=@p43,Ward=@p44,VatOnBrExp=@p45," _
                                & "VisitDays=@p46,BeRateOn=@p47,NetScm=@p48,Stocktrf=@p49,VatonDis=@p50,SalePur=@p51,AddScmPer=@p52," _
                                & "PurRateInc=@p53,InvFormat=@p54,RootCode=@p55,MaxOSAmt=@p56,MaxInvAmt=@p57,mValid=@p58," _
                                & "TaxAfterDis=@p59,ChqClearType=@p60,ScmAfterDis=@p61,SRateMargin=@p62,SaleBrExpMsg=@p63," _
                                & "MaxLimitOn=@p64,Address3=@p65,Address4=@p66,Address5=@p67,Wrtype=@p68,NOILimit=@p69,MTag=@p70," _
                                & "CrLimitLock=@p71,AutoNetRate=@p72,DLNO1=@p73,LorC=@p74,Dis=@p75,Sequence=@p76,CCcharges=@p77," _
                                & "SRRepl=@p78,BeRateOnRN=@p79,BrExpLockAmtPer=@p80,BrExpLockAP=@p81,BrExpLockNoOfInv=@p82," _
                                & "CentCode=@p83,TemplateID=@p84,PwdProtect=@p85,InvExport=@p86,InvPrintOrder=@p87,CostCentre=@p88," _
                                & "DLExpiry=@p89,AbrvName=@p90,CustID=@p91,OpDate=@p92,BillRefReq=@p93,IFSC=@p94,Name2A2B=@p95," _
                                & "UPC=@p96,UserId=@p97,SyncNo=@p98,Abop_Trf=@p99,MiscSettings=@p100,CompID=@p101,Group_No=@p102," _
                                & "Centtaxdis=@p103,Serieslock=@p104,HOcode=@p105,Ref=@p106,SyncTag='',SchemeType=@p107," _
                                & "GSTNo=@p108 where altercode = @p109 and slcd=@p110"
                            ' The reader is closed before the update, because the connection
                            ' cannot run another command while it is open.
                            drCheck.Close()
                            NewCommand(mStrsql, t, lValues).ExecuteNonQuery()
                        Else
                            ' The new local code is the highest existing code plus one, read
                            ' inside this transaction. An empty acm table gives 1.
                            Dim mAcmCode As Long = gda.GetRecordsCount("select isnull(max(code),0) + 1 from acm", t)
                            ' The insert uses the array out of order: Altercode @p109, Slcd @p110,
                            ' statecode @p19 near the end, MaxOSInv @p111, SyncTag @p112,
                            ' CustGroup @p113, BranchCode @p114. sman, area and route are 0, TrfAc
                            ' is empty, DisOnTSR is 'N' and TaxRetInv is 'R'.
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
                                & mAcmCode & ",@p109,@p110," & mGrpCode & ",@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12,@p13,@p14,@p15,@p16,@p17,@p18,@p20,@p21," _
                                & "@p22,@p23,@p24,@p25,@p26,@p27,@p28,@p29,@p30,@p31,@p32,@p33,@p34,@p35,@p36,@p37,@p38,@p39,@p40,@p41," _
                                & "@p42,@p43,@p44,@p45,@p46,@p47,@p48,@p49,@p50,@p51,@p52,@p53,@p54,@p55,@p56,@p57,@p111,@p58,@p59," _
                                & "@p60,@p61,@p62,@p63,@p64,@p65,@p66,@p67,@p68,@p69,@p70,@p71,@p72,@p73,@p74,@p75,@p76,@p77,@p78,@p79," _
                                & "@p80,@p81,@p82,@p83,@p112,@p84,@p85,@p86,@p87,@p88,@p89,@p90,@p91,@p92,@p113,@p93,@p94,@p95,@p96," _
                                & "@p97,@p98,@p99,@p100,@p101,@p102,@p103,@p104,@p114,@p105,0,0,0,@p19,'',@p106,@p107,'N','R',@p108)"

                            ' The reader must be closed before the insert runs on this connection.
                            drCheck.Close()
                            NewCommand(mStrsql, t, lValues).ExecuteNonQuery()

                            ' Only new accounts get this acmextra row, linking the local code to
                            ' the slcd and head-office code. @p0 and @p1 belong to this command,
                            ' not the array.
                            NewCommand("insert into acmextra (code,slcd,HoCode) values (" & mAcmCode & ",@p0,@p1)", t, itm.Slcd, itm.Code).ExecuteNonQuery()
                        End If

                        ' One commit covers both acm and acmextra, so a failed acmextra insert
                        ' also undoes the account row.
                        t.Commit()
                    Catch ex As Exception
                        ' A failure blocks the sync-date update, but the loop goes on to the next
                        ' record.
                        lFailed = True
                        If Not IsDBNull(t) Then
                            If t IsNot Nothing AndAlso t.Connection IsNot Nothing Then t.Rollback()
                            ' Unlike the other sync methods, this log holds only the message, not
                            ' the SQL text.
                            CreateTextFile("Errlog_SLGL_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                    mExCnt = mExCnt + 1
                Next
                ' Runs whenever the loop was reached, even when records failed, and outside any
                ' record transaction. It covers all acm rows: any dlexpiry on or before
                ' 31-Dec-2015 becomes null.
                gda.InsertUpdateDeleteRecord("update acm set dlexpiry = null where dlexpiry <= '31-Dec-2015'")
                ' Delete then insert replaces the stored date with today only when every record
                ' succeeded.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtAcmSLGL'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtAcmSLGL','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If

            End If
        Catch ex As Exception
            ' Failures outside the loop, such as parse errors, are logged here and leave the sync
            ' date unchanged.
            CreateTextFile("Errlog_SLGL_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

    End Sub
#End Region


End Class
