' Account master rows are pulled from a head office web service and merged into the local acm
' table. GetAcm reads the last sync date from modulename and posts it with the branch name. It
' parses the JSON array and copies each row into one Acm record. Inside a per-account transaction
' it turns salesman, area, route and transfer-account codes into local ids, then updates the
' matching acm row or inserts a new one with an acmextra companion. NewAcmCommand and GetAcmLookup
' bind positional @pN parameters to that transaction, and errors are written to text log files
' instead of being raised.
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form
#Region "Master Download"
    ''' <summary>
    ''' Pulls accounts changed since the last recorded sync date from head office and adds or
    ''' updates each one in acm, one transaction per account. The sync date moves to today only when
    ''' the service returns at least one row and no account fails.
    ''' </summary>
    Private Sub GetAcm()
        ' Starts False and becomes True only in the per-account Catch below. Even one rolled-back
        ' account then keeps the sync date from moving forward.
        Dim lFailed As Boolean
        Dim mAcm As DataMember.Acm
        ' One variable is reused across loop passes. After a Commit or Rollback its Connection
        ' becomes Nothing, which the Catch block checks before rolling back.
        Dim objTrans As SqlTransaction
        ' The same reader variable serves the sync-date query and the per-account existence check.
        ' Each reader is closed before another command runs on the connection.
        Dim rsTmp As SqlDataReader
        Application.DoEvents()
        TimerAPI.Interval = mInterval
        Dim lngAcno As Long, lngSmid As Integer, lngOldSmid As Integer
        Dim lngCode As Integer
        Dim mLastFromDt As Date
        Dim lngAreaID As Integer
        Dim lngRouteID As Integer
        Dim strMsg As String
        Dim i As Integer
        Dim TrfAcCode As String
        Dim cmdAcm As SqlCommand
        Try
            ' With no connection the sub returns quietly with nothing logged. If the check itself
            ' throws, the error is logged and the sync attempt still goes ahead.
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_Acm_" & mStatusCode.ToString + ".txt", ex.Message)
        End Try
        Try
            ' The stored Dt1 is the lower bound sent to the service. When no LastSyncDtAcm row
            ' exists, a fixed start date is used instead, so the first run asks for everything
            ' changed since then.
            rsTmp = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtAcm'")
            If rsTmp.HasRows = True Then
                rsTmp.Read()
                mLastFromDt = Format(rsTmp("Dt1"), "dd-MMM-yyyy")
                ' The same value is also kept in the form-level field next to the local copy.
                mLastAcmSyncDt = Format(rsTmp("Dt1"), "dd-MMM-yyyy")
            Else
                mLastFromDt = "01-Apr-2016"
                mLastAcmSyncDt = "01-Apr-2016"
            End If
            rsTmp.Close()
            ' The JSON body is built by hand with two keys: lSuppName carries the branch name and
            ' lDate carries the sync date in day-month-year form. A quote inside gBranchName would
            ' end up inside the string unescaped.
            strMsg = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(mLastFromDt, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlBranchGetAcm, strMsg, "POST")
            If CheckStatusErr() = True Then
                ' The raw response is logged under a name keyed by the status code, e.g. status
                ' 500 gives Errlog_Acm_500.txt. Nothing is synced and the sync date stays as it
                ' was.
                CreateTextFile("Errlog_Acm_" & mStatusCode.ToString + ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            ' The array under branchgetacmResult gives the row count. Each field below is read
            ' again from mjobj by row index and key.
            mjArr = mjobj.GetValue("branchgetacmResult")
            If mStrResponse IsNot Nothing And mjArr.Count > 0 And (mStatusCode >= 200 And mStatusCode < 300) Then
                ' This first report sends the row count, not a percentage. The reports inside the
                ' loop then send 100 / Count * i. For 8 rows at i = 4 that is 50, and the last
                ' pass reports 87, never 100.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For i = 0 To mjArr.Count - 1 Step 1
                    BackgroundWorker1.ReportProgress(CInt(100 / mjArr.Count * i))
                    ' Every field of the reused mAcm record is assigned on each pass, so no value
                    ' from the previous account carries over. The JSON keys must match the
                    ' service's names exactly. A missing key makes the JObject indexer return
                    ' Nothing for that field.
                    mAcm.Code = mjobj("branchgetacmResult")(i)("Code")
                    mAcm.Altercode = mjobj("branchgetacmResult")(i)("Altercode")
                    mAcm.Slcd = mjobj("branchgetacmResult")(i)("Slcd")
                    mAcm.Groupcode = mjobj("branchgetacmResult")(i)("Groupcode")
                    mAcm.Name = mjobj("branchgetacmResult")(i)("Name")
                    mAcm.Type = mjobj("branchgetacmResult")(i)("Type")
                    mAcm.Stax = mjobj("branchgetacmResult")(i)("Stax")
                    mAcm.Status = mjobj("branchgetacmResult")(i)("Status")
                    mAcm.SysRec = mjobj("branchgetacmResult")(i)("SysRec")
                    mAcm.CreditCard = mjobj("branchgetacmResult")(i)("CreditCard")
                    mAcm.TrimName = mjobj("branchgetacmResult")(i)("TrimName")
                    mAcm.Address = mjobj("branchgetacmResult")(i)("Address")
                    mAcm.Address1 = mjobj("branchgetacmResult")(i)("Address1")
                    mAcm.Address2 = mjobj("branchgetacmResult")(i)("Address2")
                    mAcm.Telephone = mjobj("branchgetacmResult")(i)("Telephone")
                    mAcm.Telephone1 = mjobj("branchgetacmResult")(i)("Telephone1")
                    mAcm.Mobile = mjobj("branchgetacmResult")(i)("Mobile")
                    mAcm.EMail = mjobj("branchgetacmResult")(i)("EMail")
                    mAcm.Creditsale = mjobj("branchgetacmResult")(i)("Creditsale")
                    mAcm.Doctor = mjobj("branchgetacmResult")(i)("Doctor")
                    mAcm.Sman = mjobj("branchgetacmResult")(i)("Sman")
                    mAcm.Area = mjobj("branchgetacmResult")(i)("Area")
                    mAcm.Route = mjobj("branchgetacmResult")(i)("Route")
                    mAcm.DLNO = mjobj("branchgetacmResult")(i)("DLNO")
                    mAcm.LSTNO = mjobj("branchgetacmResult")(i)("LSTNO")
                    mAcm.CSTNO = mjobj("branchgetacmResult")(i)("CSTNO")
                    mAcm.TIN = mjobj("branchgetacmResult")(i)("TIN")
                    mAcm.Mday = mjobj("branchgetacmResult")(i)("Mday")
                    mAcm.Bday = mjobj("branchgetacmResult")(i)("Bday")
                    mAcm.Aday = mjobj("branchgetacmResult")(i)("Aday")
                    mAcm.Sbtype = mjobj("branchgetacmResult")(i)("Sbtype")
                    mAcm.Wr = mjobj("branchgetacmResult")(i)("Wr")
                    mAcm.BANK = mjobj("branchgetacmResult")(i)("BANK")
                    mAcm.Branch = mjobj("branchgetacmResult")(i)("Branch")
                    mAcm.Closed = mjobj("branchgetacmResult")(i)("Closed")
                    mAcm.ContactPerson1 = mjobj("branchgetacmResult")(i)("ContactPerson1")
                    mAcm.ContactPerson2 = mjobj("branchgetacmResult")(i)("ContactPerson2")
                    mAcm.Contact1Mobile = mjobj("branchgetacmResult")(i)("Contact1Mobile")
                    mAcm.Contact2Mobile = mjobj("branchgetacmResult")(i)("Contact2Mobile")
                    mAcm.PAN = mjobj("branchgetacmResult")(i)("PAN")
                    mAcm.WholeSale = mjobj("branchgetacmResult")(i)("WholeSale")
                    mAcm.CrLimit = mjobj("branchgetacmResult")(i)("CrLimit")
                    mAcm.Remarks = mjobj("branchgetacmResult")(i)("Remarks")
                    mAcm.CreditCardNo = mjobj("branchgetacmResult")(i)("CreditCardNo")
                    mAcm.CenttaxDis = mjobj("branchgetacmResult")(i)("CenttaxDis")
                    mAcm.SeriesLock = mjobj("branchgetacmResult")(i)("SeriesLock")
                    mAcm.RnCn = mjobj("branchgetacmResult")(i)("RnCn")
                    mAcm.RnDis = mjobj("branchgetacmResult")(i)("RnDis")
                    mAcm.CnDisB = mjobj("branchgetacmResult")(i)("CnDisB")
                    mAcm.CnDisE = mjobj("branchgetacmResult")(i)("CnDisE")
                    mAcm.Panel = mjobj("branchgetacmResult")(i)("Panel")
                    mAcm.Flag = mjobj("branchgetacmResult")(i)("Flag")
                    mAcm.Margin = mjobj("branchgetacmResult")(i)("Margin")
                    mAcm.Ward = mjobj("branchgetacmResult")(i)("Ward")
                    mAcm.VatOnBrExp = mjobj("branchgetacmResult")(i)("VatOnBrExp")
                    mAcm.VisitDays = mjobj("branchgetacmResult")(i)("VisitDays")

                    mAcm.BeRateOn = mjobj("branchgetacmResult")(i)("BeRateOn")
                    mAcm.NetScm = mjobj("branchgetacmResult")(i)("NetScm")
                    mAcm.Stocktrf = mjobj("branchgetacmResult")(i)("Stocktrf")
                    mAcm.VatonDis = mjobj("branchgetacmResult")(i)("VatonDis")
                    mAcm.SalePur = mjobj("branchgetacmResult")(i)("SalePur")
                    mAcm.AddScmPer = mjobj("branchgetacmResult")(i)("AddScmPer")
                    mAcm.PurRateInc = mjobj("branchgetacmResult")(i)("PurRateInc")
                    mAcm.InvFormat = mjobj("branchgetacmResult")(i)("InvFormat")
                    mAcm.RootCode = mjobj("branchgetacmResult")(i)("RootCode")
                    mAcm.MaxOSAmt = mjobj("branchgetacmResult")(i)("MaxOSAmt")
                    mAcm.MaxInvAmt = mjobj("branchgetacmResult")(i)("MaxInvAmt")
                    mAcm.MaxOSInv = mjobj("branchgetacmResult")(i)("MaxOSInv")
                    mAcm.MValid = mjobj("branchgetacmResult")(i)("MValid")
                    mAcm.TaxAfterDis = mjobj("branchgetacmResult")(i)("TaxAfterDis")
                    mAcm.ChqClearType = mjobj("branchgetacmResult")(i)("ChqClearType")
                    mAcm.ScmAfterDis = mjobj("branchgetacmResult")(i)("ScmAfterDis")
                    mAcm.SRateMargin = mjobj("branchgetacmResult")(i)("SRateMargin")
                    mAcm.SaleBrExpMsg = mjobj("branchgetacmResult")(i)("SaleBrExpMsg")
                    mAcm.MaxLimitOn = mjobj("branchgetacmResult")(i)("MaxLimitOn")
                    mAcm.Address3 = mjobj("branchgetacmResult")(i)("Address3")
                    mAcm.Address4 = mjobj("branchgetacmResult")(i)("Address4")
                    mAcm.Address5 = mjobj("branchgetacmResult")(i)("Address5")
                    mAcm.Wrtype = mjobj("branchgetacmResult")(i)("Wrtype")
                    mAcm.TrfAc = mjobj("branchgetacmResult")(i)("TrfAc")
                    mAcm.NOILimit = mjobj("branchgetacmResult")(i)("NOILimit")
                    mAcm.MTag = mjobj("branchgetacmResult")(i)("MTag")
                    mAcm.MState = mjobj("branchgetacmResult")(i)("MState")
                    mAcm.CrLimitLock = mjobj("branchgetacmResult")(i)("CrLimitLock")
                    mAcm.AutoNetRate = mjobj("branchgetacmResult")(i)("AutoNetRate")
                    mAcm.DLNO1 = mjobj("branchgetacmResult")(i)("DLNO1")
                    mAcm.LorC = mjobj("branchgetacmResult")(i)("LorC")
                    mAcm.Dis = mjobj("branchgetacmResult")(i)("Dis")
                    mAcm.Sequence = mjobj("branchgetacmResult")(i)("Sequence")
                    mAcm.CCcharges = mjobj("branchgetacmResult")(i)("CCcharges")
                    mAcm.SRRepl = mjobj("branchgetacmResult")(i)("SRRepl")

                    mAcm.BeRateOnRN = mjobj("branchgetacmResult")(i)("BeRateOnRN")
                    mAcm.BrExpLockAmtPer = mjobj("branchgetacmResult")(i)("BrExpLockAmtPer")
                    mAcm.BrExpLockAP = mjobj("branchgetacmResult")(i)("BrExpLockAP")
                    mAcm.BrExpLockNoOfInv = mjobj("branchgetacmResult")(i)("BrExpLockNoOfInv")
                    mAcm.CentCode = mjobj("branchgetacmResult")(i)("CentCode")
                    mAcm.SyncTag = mjobj("branchgetacmResult")(i)("SyncTag")
                    mAcm.TemplateID = mjobj("branchgetacmResult")(i)("TemplateID")
                    mAcm.PwdProtect = mjobj("branchgetacmResult")(i)("PwdProtect")
                    mAcm.InvExport = mjobj("branchgetacmResult")(i)("InvExport")
                    mAcm.InvPrintOrder = mjobj("branchgetacmResult")(i)("InvPrintOrder")
                    mAcm.CostCentre = mjobj("branchgetacmResult")(i)("CostCentre")
                    mAcm.DLExpiry = mjobj("branchgetacmResult")(i)("DLExpiry")
                    mAcm.AbrvName = mjobj("branchgetacmResult")(i)("AbrvName")
                    mAcm.CustID = mjobj("branchgetacmResult")(i)("CustID")
                    mAcm.OpDate = mjobj("branchgetacmResult")(i)("OpDate")
                    mAcm.CustGroup = mjobj("branchgetacmResult")(i)("CustGroup")
                    mAcm.BillRefReq = mjobj("branchgetacmResult")(i)("BillRefReq")
                    mAcm.IFSC = mjobj("branchgetacmResult")(i)("IFSC")
                    mAcm.Name2A2B = mjobj("branchgetacmResult")(i)("Name2A2B")
                    mAcm.UPC = mjobj("branchgetacmResult")(i)("UPC")
                    mAcm.UserID = mjobj("branchgetacmResult")(i)("UserID")
                    mAcm.SyncNo = mjobj("branchgetacmResult")(i)("SyncNo")
                    mAcm.Abop_Trf = mjobj("branchgetacmResult")(i)("Abop_Trf")
                    mAcm.MiscSettings = mjobj("branchgetacmResult")(i)("MiscSettings")
                    mAcm.CompID = mjobj("branchgetacmResult")(i)("CompID")
                    mAcm.Group_No = mjobj("branchgetacmResult")(i)("Group_No")
                    mAcm.BranchCode = mjobj("branchgetacmResult")(i)("BranchCode")
                    mAcm.SmCode = mjobj("branchgetacmResult")(i)("SmCode")
                    mAcm.AreaCode = mjobj("branchgetacmResult")(i)("AreaCode")
                    mAcm.RouteCode = mjobj("branchgetacmResult")(i)("RouteCode")
                    mAcm.StateCode = mjobj("branchgetacmResult")(i)("StateCode")
                    mAcm.Ref = mjobj("branchgetacmResult")(i)("Ref")
                    mAcm.SchemeType = mjobj("branchgetacmResult")(i)("SchemeType")
                    mAcm.GSTNo = mjobj("branchgetacmResult")(i)("GSTNo")
                    mAcm.Updated_at = mjobj("branchgetacmResult")(i)("Updated_at")

                    Try
                        ' The connection is reopened if it was closed. The transaction then covers
                        ' only this one account, so a failure undoes this account's writes and the
                        ' loop continues with the next.
                        If db.State = ConnectionState.Closed Then Connect()
                        objTrans = db.BeginTransaction
                        ' The local ids are reset each pass. A blank code below then leaves 0
                        ' instead of the previous account's id.
                        lngSmid = 0
                        lngAreaID = 0
                        lngOldSmid = 0
                        lngRouteID = 0

                        ' Salesman, area and route are resolved by matching the incoming altercode
                        ' against master rows of slcd SM, AR and RT. When no row matches,
                        ' GetAcmLookup returns 0, so the account is stored with id 0.
                        If mAcm.SmCode <> "" Then
                            lngSmid = GetAcmLookup("select code from master where altercode=@p0 and slcd = 'SM'", objTrans, mAcm.SmCode)
                        End If
                        If mAcm.AreaCode <> "" Then
                            lngAreaID = GetAcmLookup("select code from master where altercode=@p0 and slcd = 'AR'", objTrans, mAcm.AreaCode)
                        End If
                        If mAcm.RouteCode <> "" Then
                            lngRouteID = GetAcmLookup("select code from master where altercode=@p0 and slcd = 'RT'", objTrans, mAcm.RouteCode)
                        End If
                        If mAcm.TrfAc <> "" Then
                            ' In this lookup '@' sits inside quotes, so it is a literal Panel
                            ' value and not a parameter marker. Only @p0 and @p1 are bound.
                            ' Because TrfAcCode is a String, a failed lookup stores "0" rather
                            ' than a blank.
                            TrfAcCode = GetAcmLookup("select code from acm where altercode=@p0 and slcd = 'CL' and Branchcode=@p1 and Panel = '@'", objTrans, mAcm.TrfAc, mAcm.BranchCode)
                        Else
                            TrfAcCode = ""
                        End If
                        ' An existing local account is identified by altercode, slcd, branch code
                        ' and UPC together. If any of the four differs, the row counts as new and
                        ' a second account is inserted.
                        rsTmp = NewAcmCommand("select * from acm with (nolock) where altercode=@p0 and slcd=@p1 and Branchcode=@p2 and upc=@p3", objTrans, mAcm.Altercode, mAcm.Slcd, mAcm.BranchCode, mAcm.UPC).ExecuteReader()
                        If rsTmp.HasRows = True Then
                            rsTmp.Read()
                            ' The p-numbers here are positional and must match the order of the
                            ' values passed to NewAcmCommand below. The WHERE clause reuses @p97,
                            ' the same UPC value that is also written. Sman, area and route are
                            ' spliced in as numbers, and SyncTag is cleared. The head office Code
                            ' goes into HOcode, while the local code is left untouched. MaxOSInv
                            ' and CustGroup are not written here, so once a row exists they keep
                            ' their local values.
                            mStrsql = "update acm set Name=@p0,Groupcode=@p1,Type=@p2,Stax=@p3,Status=@p4,SysRec=@p5," &
                            "CreditCard=@p6,TrimName=@p7,Address=@p8,Address1=@p9,Address2=@p10," &
                            "telephone=@p11,telephone1=@p12,Mobile=@p13,EMail=@p14,Creditsale=@p15," &
                            "DLNO=@p16,LSTNO=@p17,CSTNO=@p18,TIN=@p19,sman=" & lngSmid & ",area=" & lngAreaID &
                            ",route=" & lngRouteID & ",statecode=@p20,Mday=@p21,Bday=@p22,Aday=@p23,Sbtype=@p24," &
                            "Wr=@p25,BANK=@p26,Branch=@p27,Closed=@p28,ContactPerson1=@p29," &
                            "ContactPerson2=@p30,Contact1Mobile=@p31,Contact2Mobile=@p32," &
                            "Pan=@p33,WholeSale=@p34,CrLimit=@p35,Remarks=@p36,CreditCardNo=@p37," &
                            "RnCn=@p38,RnDis=@p39,CnDisB=@p40,CnDisE=@p41,Panel=@p42,Flag=@p43," &
                            "Margin=@p44,Ward=@p45," &
                            "VatOnBrExp=@p46,VisitDays=@p47,BeRateOn=@p48,NetScm=@p49,Stocktrf=@p50," &
                            "VatonDis=@p51,SalePur=@p52,AddScmPer=@p53,PurRateInc=@p54,InvFormat=@p55," &
                            "RootCode=@p56,MaxOSAmt=@p57,MaxInvAmt=@p58,mValid=@p59,TaxAfterDis=@p60," &
                            "ChqClearType=@p61,ScmAfterDis=@p62," &
                            "SRateMargin=@p63,SaleBrExpMsg=@p64,MaxLimitOn=@p65,Address3=@p66," &
                            "Address4=@p67,Address5=@p68,Wrtype=@p69,NOILimit=@p70," &
                            "MTag=@p71,CrLimitLock=@p72,AutoNetRate=@p73,DLNO1=@p74,LorC=@p75,Dis=@p76," &
                            "Sequence=@p77,CCcharges=@p78,SRRepl=@p79,BeRateOnRN=@p80,BrExpLockAmtPer=@p81,BrExpLockAP=@p82,BrExpLockNoOfInv=@p83,CentCode=@p84,TemplateID=@p85,PwdProtect=@p86,InvExport=@p87,InvPrintOrder=@p88,CostCentre=@p89,DLExpiry=@p90,AbrvName=@p91,CustID=@p92,OpDate=@p93,BillRefReq=@p94,IFSC=@p95,Name2A2B=@p96,UPC=@p97,UserId=@p98,SyncNo=@p99,Abop_Trf=@p100,MiscSettings=@p101,CompID=@p102,Group_No=@p103,Centtaxdis=@p104,Serieslock=@p105,Trfac =@p106,HOcode=@p107,Ref=@p108,SyncTag='',SchemeType=@p109,GSTNo=@p110 where altercode = @p111 and slcd=@p112 and Branchcode=@p113 and upc=@p97"
                            ' There are 114 values, @p0 to @p113. TrfAcCode takes the Trfac slot
                            ' at @p106, and mAcm.Code goes to HOcode at @p107.
                            cmdAcm = NewAcmCommand(mStrsql, objTrans,
                                mAcm.Name, mAcm.Groupcode, mAcm.Type, mAcm.Stax, mAcm.Status, mAcm.SysRec,
                                mAcm.CreditCard, mAcm.TrimName, mAcm.Address, mAcm.Address1, mAcm.Address2,
                                mAcm.Telephone, mAcm.Telephone1, mAcm.Mobile, mAcm.EMail, mAcm.Creditsale,
                                mAcm.DLNO, mAcm.LSTNO, mAcm.CSTNO, mAcm.TIN,
                                mAcm.StateCode, mAcm.Mday, mAcm.Bday, mAcm.Aday, mAcm.Sbtype,
                                mAcm.Wr, mAcm.BANK, mAcm.Branch, mAcm.Closed, mAcm.ContactPerson1,
                                mAcm.ContactPerson2, mAcm.Contact1Mobile, mAcm.Contact2Mobile,
                                mAcm.PAN, mAcm.WholeSale, mAcm.CrLimit, mAcm.Remarks, mAcm.CreditCardNo,
                                mAcm.RnCn, mAcm.RnDis, mAcm.CnDisB, mAcm.CnDisE, mAcm.Panel, mAcm.Flag,
                                mAcm.Margin, mAcm.Ward,
                                mAcm.VatOnBrExp, mAcm.VisitDays, mAcm.BeRateOn, mAcm.NetScm, mAcm.Stocktrf,
                                mAcm.VatonDis, mAcm.SalePur, mAcm.AddScmPer, mAcm.PurRateInc, mAcm.InvFormat,
                                mAcm.RootCode, mAcm.MaxOSAmt, mAcm.MaxInvAmt, mAcm.MValid, mAcm.TaxAfterDis,
                                mAcm.ChqClearType, mAcm.ScmAfterDis,
                                mAcm.SRateMargin, mAcm.SaleBrExpMsg, mAcm.MaxLimitOn, mAcm.Address3,
                                mAcm.Address4, mAcm.Address5, mAcm.Wrtype, mAcm.NOILimit,
                                mAcm.MTag, mAcm.CrLimitLock, mAcm.AutoNetRate, mAcm.DLNO1, mAcm.LorC, mAcm.Dis,
                                mAcm.Sequence, mAcm.CCcharges, mAcm.SRRepl, mAcm.BeRateOnRN, mAcm.BrExpLockAmtPer, mAcm.BrExpLockAP, mAcm.BrExpLockNoOfInv, mAcm.CentCode, mAcm.TemplateID, mAcm.PwdProtect,
                                mAcm.InvExport, mAcm.InvPrintOrder, mAcm.CostCentre, mAcm.DLExpiry, mAcm.AbrvName, mAcm.CustID, mAcm.OpDate, mAcm.BillRefReq, mAcm.IFSC, mAcm.Name2A2B,
                                mAcm.UPC, mAcm.UserID, mAcm.SyncNo, mAcm.Abop_Trf, mAcm.MiscSettings, mAcm.CompID, mAcm.Group_No, mAcm.CenttaxDis, mAcm.SeriesLock, TrfAcCode,
                                mAcm.Code, mAcm.Ref, mAcm.SchemeType, mAcm.GSTNo,
                                mAcm.Altercode, mAcm.Slcd, mAcm.BranchCode)
                            ' The local code and the old salesman are read before the reader is
                            ' closed. Without MARS, a SqlConnection allows no other command while
                            ' a reader is open, so ExecuteNonQuery must come after the Close.
                            lngCode = rsTmp("code")
                            lngOldSmid = rsTmp("sman")
                            rsTmp.Close()
                            cmdAcm.ExecuteNonQuery()
                            ' A salesman change is pushed to this account's Billost rows, keyed by
                            ' the local code, and OsAmtSync is set to -1 there. For example, an
                            ' old sman of 5 and a new lookup of 7 set sman to 7 on all of that
                            ' account's Billost rows.
                            If lngOldSmid <> lngSmid Then
                                gda.InsertUpdateDeleteRecord("update Billost set sman = " & lngSmid & ",OsAmtSync=-1 where acno = " & lngCode, objTrans)
                            End If
                        Else
                            ' The next local code is the highest existing code plus one, read
                            ' inside the transaction. It gives 1 when acm is empty, and 42 when
                            ' the highest code is 41.
                            lngAcno = gda.GetRecordsCount("select isnull(max(code),0) + 1 from acm", objTrans)
                            ' The local code is spliced in first, and @p0 starts at Altercode. For
                            ' new accounts DisOnTSR is fixed at 'N' and TaxRetInv at 'R'. Unlike
                            ' the update, SyncTag here takes the incoming value.
                            mStrsql = "Insert into acm(Code,Altercode,Slcd,Groupcode,Name,Type,Stax,Status,SysRec,CreditCard,TrimName,Address,Address1,Address2,telephone,Telephone1,Mobile,EMail,Creditsale,DLNO,LSTNO,CSTNO,TIN,Mday,Bday,Aday,Sbtype,Wr,BANK,Branch,Closed,ContactPerson1,ContactPerson2,Contact1Mobile,Contact2Mobile,PAN,WholeSale,CrLimit,Remarks,CreditCardNo,RnCn,RnDis,CnDisB,CnDisE,Panel,Flag,margin,Ward, VatOnBrExp,VisitDays,BeRateOn,NetScm,Stocktrf,VatonDis,SalePur,AddScmPer,PurRateInc,InvFormat,RootCode,MaxOSAmt,MaxInvAmt,MaxOSInv,mValid,TaxAfterDis,ChqClearType,ScmAfterDis,SRateMargin,SaleBrExpMsg,MaxLimitOn,Address3,Address4,Address5,Wrtype,NOILimit,MTag,CrLimitLock,AutoNetRate,DLNO1,LorC,Dis,Sequence,CCcharges,SRRepl,BeRateOnRN,BrExpLockAmtPer,BrExpLockAP,BrExpLockNoOfInv,CentCode,SyncTag,TemplateID,PwdProtect,InvExport,InvPrintOrder,CostCentre,DLExpiry,AbrvName,CustID,OpDate,CustGroup,BillRefReq,IFSC,Name2A2B,UPC,UserID,SyncNo,Abop_Trf,MiscSettings,CompID,Group_No,Centtaxdis,Serieslock,BranchCode,HOCode,sman,area,route,statecode,TrfAc,Ref,SchemeType,DisOnTSR,TaxRetInv,GSTNo)values( " & lngAcno &
                            ",@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9,@p10,@p11,@p12,@p13,@p14,@p15,@p16,@p17,@p18,@p19" &
                            ",@p20,@p21,@p22,@p23,@p24,@p25,@p26,@p27,@p28,@p29,@p30,@p31,@p32,@p33,@p34,@p35,@p36,@p37,@p38,@p39" &
                            ",@p40,@p41,@p42,@p43,@p44,@p45,@p46,@p47,@p48,@p49,@p50,@p51,@p52,@p53,@p54,@p55,@p56,@p57,@p58,@p59" &
                            ",@p60,@p61,@p62,@p63,@p64,@p65,@p66,@p67,@p68,@p69,@p70,@p71,@p72,@p73,@p74,@p75,@p76,@p77,@p78,@p79" &
                            ",@p80,@p81,@p82,@p83,@p84,@p85,@p86,@p87,@p88,@p89,@p90,@p91,@p92,@p93,@p94,@p95,@p96,@p97,@p98,@p99" &
                            ",@p100,@p101,@p102,@p103,@p104,@p105,@p106,@p107,@p108,@p109,@p110,@p111," & lngSmid & "," & lngAreaID & "," & lngRouteID & ",@p112,@p113,@p114,@p115,'N','R',@p116)"
                            ' There are 117 values, @p0 to @p116. After SeriesLock come
                            ' BranchCode, the head office Code for HOCode, then StateCode,
                            ' TrfAcCode, Ref, SchemeType and GSTNo.
                            cmdAcm = NewAcmCommand(mStrsql, objTrans,
                                mAcm.Altercode, mAcm.Slcd, mAcm.Groupcode, mAcm.Name, mAcm.Type, mAcm.Stax, mAcm.Status, mAcm.SysRec, mAcm.CreditCard, mAcm.TrimName,
                                mAcm.Address, mAcm.Address1, mAcm.Address2, mAcm.Telephone, mAcm.Telephone1, mAcm.Mobile, mAcm.EMail, mAcm.Creditsale, mAcm.DLNO, mAcm.LSTNO,
                                mAcm.CSTNO, mAcm.TIN, mAcm.Mday, mAcm.Bday, mAcm.Aday, mAcm.Sbtype, mAcm.Wr, mAcm.BANK, mAcm.Branch, mAcm.Closed,
                                mAcm.ContactPerson1, mAcm.ContactPerson2, mAcm.Contact1Mobile, mAcm.Contact2Mobile, mAcm.PAN, mAcm.WholeSale, mAcm.CrLimit, mAcm.Remarks, mAcm.CreditCardNo, mAcm.RnCn,
                                mAcm.RnDis, mAcm.CnDisB, mAcm.CnDisE, mAcm.Panel, mAcm.Flag, mAcm.Margin, mAcm.Ward, mAcm.VatOnBrExp, mAcm.VisitDays, mAcm.BeRateOn,
                                mAcm.NetScm, mAcm.Stocktrf, mAcm.VatonDis, mAcm.SalePur, mAcm.AddScmPer, mAcm.PurRateInc, mAcm.InvFormat, mAcm.RootCode, mAcm.MaxOSAmt, mAcm.MaxInvAmt,
                                mAcm.MaxOSInv, mAcm.MValid, mAcm.TaxAfterDis, mAcm.ChqClearType, mAcm.ScmAfterDis, mAcm.SRateMargin, mAcm.SaleBrExpMsg, mAcm.MaxLimitOn, mAcm.Address3, mAcm.Address4,
                                mAcm.Address5, mAcm.Wrtype, mAcm.NOILimit, mAcm.MTag, mAcm.CrLimitLock, mAcm.AutoNetRate, mAcm.DLNO1, mAcm.LorC, mAcm.Dis, mAcm.Sequence,
                                mAcm.CCcharges, mAcm.SRRepl, mAcm.BeRateOnRN, mAcm.BrExpLockAmtPer, mAcm.BrExpLockAP, mAcm.BrExpLockNoOfInv, mAcm.CentCode, mAcm.SyncTag, mAcm.TemplateID, mAcm.PwdProtect,
                                mAcm.InvExport, mAcm.InvPrintOrder, mAcm.CostCentre, mAcm.DLExpiry, mAcm.AbrvName, mAcm.CustID, mAcm.OpDate, mAcm.CustGroup, mAcm.BillRefReq, mAcm.IFSC,
                                mAcm.Name2A2B, mAcm.UPC, mAcm.UserID, mAcm.SyncNo, mAcm.Abop_Trf, mAcm.MiscSettings, mAcm.CompID, mAcm.Group_No, mAcm.CenttaxDis, mAcm.SeriesLock,
                                mAcm.BranchCode, mAcm.Code, mAcm.StateCode, TrfAcCode, mAcm.Ref, mAcm.SchemeType, mAcm.GSTNo)
                            ' The existence reader returned no rows but is still open. It has to
                            ' be closed before the insert can run on the same connection.
                            rsTmp.Close()
                            cmdAcm.ExecuteNonQuery()
                            ' Each new acm row gets an acmextra row with the same local code, its
                            ' slcd, and the head office Code as HoCode. Both inserts commit or
                            ' roll back together.
                            NewAcmCommand("insert into acmextra (code,slcd,HoCode) values (" & lngAcno & ",@p0,@p1)", objTrans, mAcm.Slcd, mAcm.Code).ExecuteNonQuery()
                        End If
                        objTrans.Commit()
                    Catch ex As Exception
                        ' The reader is closed first so the rollback and later commands can use
                        ' the connection. When the failure came after Commit, or before the first
                        ' transaction began, the Connection check skips Rollback. In every case
                        ' the error is logged and the loop moves on.
                        lFailed = True
                        If rsTmp IsNot Nothing Then rsTmp.Close()
                        If IsDBNull(objTrans) = False Then
                            If objTrans IsNot Nothing AndAlso objTrans.Connection IsNot Nothing Then objTrans.Rollback()
                            CreateTextFile("Errlog_Acm_" & mStatusCode.ToString + ".txt", ex.Message)
                        End If
                    End Try
                Next
                ' This runs outside any transaction and even when accounts failed. It clears
                ' dlexpiry on every acm row at or before a fixed cutoff, not just on the rows
                ' received in this batch.
                gda.InsertUpdateDeleteRecord("update acm set dlexpiry = null where dlexpiry <= '31-Dec-2015'")
                ' Delete then insert keeps exactly one LastSyncDtAcm row. The date becomes today's
                ' only if no account failed and was rolled back above.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtAcm'")
                    ' Only the day is stored, with the time dropped. The next run reads this row
                    ' back at the top and sends it as lDate.
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtAcm','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If
            End If
        Catch ex As Exception
            ' Failures outside the per-account block are logged here, such as the sync-date read,
            ' the request or the JSON parse. The file name uses whatever status code was last set.
            CreateTextFile("Errlog_Acm_" & mStatusCode.ToString + ".txt", ex.Message)
        End Try

    End Sub

    Private Function NewAcmCommand(ByVal sql As String, ByVal trans As SqlTransaction, ByVal ParamArray values() As Object) As SqlCommand
        Dim cmd As New SqlCommand(sql, trans.Connection, trans)
        For n As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("@p" & n, If(values(n) Is Nothing, CObj(String.Empty), values(n)))
        Next
        Return cmd
    End Function

    ''' <summary>
    ''' The result is the first column of the first row from the scalar query, run in the caller's
    ''' transaction. The command is disposed on return. The result is an Object, so the caller's
    ''' variable type decides the conversion.
    ''' </summary>
    Private Function GetAcmLookup(ByVal sql As String, ByVal trans As SqlTransaction, ByVal ParamArray values() As Object) As Object
        Using cmd As SqlCommand = NewAcmCommand(sql, trans, values)
            Dim result As Object = cmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no row matches and DBNull when the column is null.
            ' Both become 0, so callers store 0 whenever a code is not found.
            If result Is Nothing OrElse IsDBNull(result) Then Return 0
            Return result
        End Using
    End Function

#End Region
End Class
