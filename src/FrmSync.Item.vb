Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq
Partial Public Class FrmSync
    Inherits Form

    ''' <summary>
    ''' Pulls item-master changes for this branch from the web API, starting from the last recorded
    ''' sync date, and upserts each returned item into the local item table. Each item gets its own
    ''' transaction. The stored sync date moves forward only when the response was non-empty and
    ''' every item was written without an exception.
    ''' </summary>
    Private Sub GetItem()
        ' Set to True by any item whose transaction throws. It is never reset inside the loop, so
        ' one failed item is enough to keep the sync date from advancing.
        Dim lFailed As Boolean
        ' One Items instance is reused for every array element. The assignments in the loop refill
        ' it, so each SQL statement is built from the current element's values.
        Dim rItem As New DataMember.Items
        ' Declared outside the loop so the per-item Catch can reach it. A new transaction is
        ' assigned to it on each iteration.
        Dim db_Trans As SqlTransaction = Nothing
        ' Lets the form process pending window messages before the blocking network and database
        ' work below.
        Application.DoEvents()
        ' Restores the polling timer to the form's configured interval each time a sync runs.
        TimerAPI.Interval = mInterval

        Try
            ' With no connection the method returns before reading or writing anything. If the
            ' check itself throws, the exception is only logged and the sync still goes ahead.
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If
        Catch Excp As Exception
            ' The log file name includes the current status code, so a status of 200 gives a file
            ' named Errlog_Item_200.txt.
            CreateTextFile("Errlog_Item_" & mStatusCode.ToString & ".txt", Excp.Message)
        End Try


        Try
            Dim rsSync As SqlDataReader
            Dim sDate As Date

            ' The sync watermark is kept in the modulename table, in the Dt1 column of the row
            ' whose mCaption is LastSyncDtItem.
            rsSync = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtItem'")

            If rsSync.HasRows Then
                rsSync.Read()
                ' Formatting to day-month-year text and then assigning it to a Date drops any time
                ' of day, so the request always covers whole days.
                sDate = Format(rsSync.Item("Dt1"), "dd-MMM-yyyy")
            Else
                ' When no watermark row exists yet, a fixed early start date is used, so the first
                ' sync asks for every item changed since then.
                sDate = "01-Apr-2016"
            End If

            ' The reader is closed before any further command runs on the shared connection.
            rsSync.Close()

            ' The JSON body is built by string concatenation, giving
            ' {"lSuppName":"<branch>","lDate":"<dd-MMM-yyyy>"}. A double quote inside gBranchName
            ' would end up inside the JSON string unescaped.
            Dim myReq As String = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(sDate, "dd-MMM-yyyy") & """}"

            ' The raw response text is kept in the form-level mStrResponse. CheckStatusErr and the
            ' parse below both work from it.
            mStrResponse = methodRequest(mUrlBranchGetItem, myReq, "POST")

            ' On an error status the raw response is logged and the method leaves, so the
            ' watermark stays put and the next run asks for the same date range again.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_Item_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If

            ' The response must be a JSON object whose branchgetitemsResult member is an array. If
            ' that member is absent, mjArr is Nothing, Count throws, and the outer Catch logs the
            ' exception.
            mjobj = JObject.Parse(mStrResponse)
            mjArr = DirectCast(mjobj.GetValue("branchgetitemsResult"), JArray)

            ' Uses And rather than AndAlso, so every condition is evaluated. The loop runs only
            ' for a non-empty array with a 2xx status. An empty array writes nothing and leaves
            ' the watermark unchanged.
            If (Not mStrResponse Is Nothing) And mjArr.Count > 0 And (mStatusCode >= 200 And mStatusCode < 300) Then
                ' The first report passes the item count itself as the progress value. The loop
                ' then reports a percentage for each element.
                BackgroundWorker1.ReportProgress(mjArr.Count)
                For cntList As Integer = 0 To mjArr.Count - 1
                    ' With 8 items, 100 / 8 = 12.5, and each value is rounded to an Integer as it
                    ' is passed: 0, 12, 25, 38, 50, 62, 75, 88. The loop never reports 100,
                    ' because the last index is Count - 1.
                    BackgroundWorker1.ReportProgress((100 / mjArr.Count) * cntList)
                    ' Each property is read by indexing the same element of the result array. The
                    ' JToken is converted to the property's type on assignment, so a missing key
                    ' or an unconvertible value throws into the outer Catch.
                    rItem.Code = mjobj("branchgetitemsResult")(cntList)("Code")
                    rItem.Barcode = mjobj("branchgetitemsResult")(cntList)("Barcode")
                    rItem.Name = mjobj("branchgetitemsResult")(cntList)("Name")
                    rItem.Compcode = mjobj("branchgetitemsResult")(cntList)("Compcode")
                    rItem.Compname = mjobj("branchgetitemsResult")(cntList)("Compname")
                    rItem.Pack = mjobj("branchgetitemsResult")(cntList)("Pack")
                    rItem.Unit = mjobj("branchgetitemsResult")(cntList)("Unit")
                    rItem.Expiry = mjobj("branchgetitemsResult")(cntList)("Expiry")
                    rItem.Generic = mjobj("branchgetitemsResult")(cntList)("Generic")
                    rItem.Saltcode = mjobj("branchgetitemsResult")(cntList)("Saltcode")
                    rItem.Prate = mjobj("branchgetitemsResult")(cntList)("Prate")
                    rItem.Scm1 = mjobj("branchgetitemsResult")(cntList)("Scm1")
                    rItem.Scm2 = mjobj("branchgetitemsResult")(cntList)("Scm2")
                    rItem.Srate = mjobj("branchgetitemsResult")(cntList)("Srate")
                    rItem.Saletype = mjobj("branchgetitemsResult")(cntList)("Saletype")
                    rItem.Wsrate = mjobj("branchgetitemsResult")(cntList)("Wsrate")
                    rItem.Costrate = mjobj("branchgetitemsResult")(cntList)("Costrate")
                    rItem.Status = mjobj("branchgetitemsResult")(cntList)("Status")
                    rItem.Vdt = mjobj("branchgetitemsResult")(cntList)("Vdt")
                    rItem.Splrate = mjobj("branchgetitemsResult")(cntList)("Splrate")
                    rItem.Mrp = mjobj("branchgetitemsResult")(cntList)("Mrp")
                    rItem.Box = mjobj("branchgetitemsResult")(cntList)("Box")
                    rItem.Sscm1 = mjobj("branchgetitemsResult")(cntList)("Sscm1")
                    rItem.FDis = mjobj("branchgetitemsResult")(cntList)("FDis")
                    rItem.Sscm2 = mjobj("branchgetitemsResult")(cntList)("Sscm2")
                    rItem.FDisP = mjobj("branchgetitemsResult")(cntList)("FDisP")
                    rItem.TrimName = mjobj("branchgetitemsResult")(cntList)("TrimName")
                    rItem.PresReq = mjobj("branchgetitemsResult")(cntList)("PresReq")
                    rItem.VAT = mjobj("branchgetitemsResult")(cntList)("VAT")
                    rItem.Margin = mjobj("branchgetitemsResult")(cntList)("Margin")
                    rItem.MinQty = mjobj("branchgetitemsResult")(cntList)("MinQty")
                    rItem.MaxQty = mjobj("branchgetitemsResult")(cntList)("MaxQty")
                    ' ItCase is converted explicitly to Long, while the other fields rely on
                    ' implicit conversion.
                    rItem.ItCase = CLng(mjobj("branchgetitemsResult")(cntList)("ItCase"))
                    rItem.TRate = mjobj("branchgetitemsResult")(cntList)("TRate")
                    rItem.Pic = mjobj("branchgetitemsResult")(cntList)("Pic")
                    rItem.TaxonMrp = mjobj("branchgetitemsResult")(cntList)("TaxonMrp")
                    rItem.ScmPer = mjobj("branchgetitemsResult")(cntList)("ScmPer")
                    rItem.IWeight = mjobj("branchgetitemsResult")(cntList)("IWeight")
                    rItem.VATonSrate = mjobj("branchgetitemsResult")(cntList)("VATonSrate")
                    rItem.UnitType = mjobj("branchgetitemsResult")(cntList)("UnitType")
                    rItem.DisContinue = mjobj("branchgetitemsResult")(cntList)("DisContinue")
                    rItem.MfgBy = mjobj("branchgetitemsResult")(cntList)("MfgBy")
                    rItem.MinGP = mjobj("branchgetitemsResult")(cntList)("MinGP")
                    rItem.LockScm = mjobj("branchgetitemsResult")(cntList)("LockScm")
                    rItem.FullName = mjobj("branchgetitemsResult")(cntList)("FullName")
                    rItem.CostWFQ = mjobj("branchgetitemsResult")(cntList)("CostWFQ")
                    rItem.AbrvName = mjobj("branchgetitemsResult")(cntList)("AbrvName")
                    rItem.UPCCode = mjobj("branchgetitemsResult")(cntList)("UPCCode")
                    rItem.RackNo = mjobj("branchgetitemsResult")(cntList)("RackNo")
                    rItem.SBU = mjobj("branchgetitemsResult")(cntList)("SBU")
                    rItem.LockBilling = mjobj("branchgetitemsResult")(cntList)("LockBilling")
                    rItem.CompUPC = mjobj("branchgetitemsResult")(cntList)("CompUPC")
                    rItem.ItemType = mjobj("branchgetitemsResult")(cntList)("ItemType")
                    rItem.UserID = mjobj("branchgetitemsResult")(cntList)("UserID")
                    rItem.Name1 = mjobj("branchgetitemsResult")(cntList)("Name1")
                    rItem.Name2 = mjobj("branchgetitemsResult")(cntList)("Name2")
                    rItem.Name3 = mjobj("branchgetitemsResult")(cntList)("Name3")
                    rItem.Name4 = mjobj("branchgetitemsResult")(cntList)("Name4")
                    rItem.Name5 = mjobj("branchgetitemsResult")(cntList)("Name5")
                    rItem.Flag = mjobj("branchgetitemsResult")(cntList)("Flag")
                    rItem.IucCode = mjobj("branchgetitemsResult")(cntList)("IucCode")
                    rItem.ItemGroup = mjobj("branchgetitemsResult")(cntList)("ItemGroup")
                    rItem.MiscSettings = mjobj("branchgetitemsResult")(cntList)("MiscSettings")
                    rItem.ModDt = mjobj("branchgetitemsResult")(cntList)("ModDt")
                    rItem.RopCode = mjobj("branchgetitemsResult")(cntList)("RopCode")
                    rItem.ItBarcode = mjobj("branchgetitemsResult")(cntList)("ItBarcode")
                    rItem.SBU1 = mjobj("branchgetitemsResult")(cntList)("SBU1")
                    rItem.SuppCode = mjobj("branchgetitemsResult")(cntList)("SuppCode")
                    rItem.Substitute = mjobj("branchgetitemsResult")(cntList)("Substitute")
                    rItem.Updated_at = mjobj("branchgetitemsResult")(cntList)("Updated_at")
                    rItem.SCode = mjobj("branchgetitemsResult")(cntList)("SCode")
                    rItem.HSNCode = mjobj("branchgetitemsResult")(cntList)("HSNCode")
                    rItem.IGST = mjobj("branchgetitemsResult")(cntList)("IGST")
                    rItem.CGST = mjobj("branchgetitemsResult")(cntList)("CGST")
                    rItem.SGST = mjobj("branchgetitemsResult")(cntList)("SGST")
                    rItem.Strength = mjobj("branchgetitemsResult")(cntList)("Strength")
                    rItem.Saltcode1 = mjobj("branchgetitemsResult")(cntList)("Saltcode1")
                    rItem.Strength1 = mjobj("branchgetitemsResult")(cntList)("Strength1")
                    rItem.Saltcode2 = mjobj("branchgetitemsResult")(cntList)("Saltcode2")
                    rItem.Strength2 = mjobj("branchgetitemsResult")(cntList)("Strength2")
                    rItem.Saltcode3 = mjobj("branchgetitemsResult")(cntList)("Saltcode3")
                    rItem.Strength3 = mjobj("branchgetitemsResult")(cntList)("Strength3")
                    rItem.Saltcode4 = mjobj("branchgetitemsResult")(cntList)("Saltcode4")
                    rItem.Strength4 = mjobj("branchgetitemsResult")(cntList)("Strength4")
                    rItem.Saltcode5 = mjobj("branchgetitemsResult")(cntList)("Saltcode5")
                    rItem.Strength5 = mjobj("branchgetitemsResult")(cntList)("Strength5")
                    rItem.MaxInvQty = mjobj("branchgetitemsResult")(cntList)("MaxInvQty")
                    rItem.ScmFrom = mjobj("branchgetitemsResult")(cntList)("ScmFrom")
                    rItem.ScmTo = mjobj("branchgetitemsResult")(cntList)("ScmTo")
                    rItem.CurrentScm = mjobj("branchgetitemsResult")(cntList)("CurrentScm")
                    rItem.DefSaleOnMrpLess = mjobj("branchgetitemsResult")(cntList)("DefSaleOnMrpLess")

                    ' Work for one item is isolated here. If it fails, that item is rolled back
                    ' and logged, and the loop carries on with the next element.
                    Try

                        ' Reopens the shared connection if it was closed, because BeginTransaction
                        ' needs an open connection.
                        If db.State = ConnectionState.Closed Then Connect()

                        db_Trans = db.BeginTransaction
                        ' Suppcode defaults to 0 when the item carries no SCode.
                        Dim iSupp As Integer = 0

                        If rItem.SCode <> "" Then
                            ' Looks up the local account whose altercode equals SCode and whose
                            ' slcd is SL. Whatever GetRecordsCount returns for this query is
                            ' written to the item's Suppcode column.
                            iSupp = gda.GetRecordsCount("select code from acm where altercode='" & QuoteSqlText(rItem.SCode) & "' and slcd = 'SL'", db_Trans)

                        End If

                        ' Decides between update and insert by whether a row with this code
                        ' already exists. The read runs inside the item's transaction.
                        Dim rsItem As SqlDataReader = gda.GetRecords("select * from item with (nolock) where code=" & rItem.Code, db_Trans)

                        If rsItem.HasRows Then

                            ' The update path overwrites descriptive, tax, salt and scheme fields
                            ' but leaves the rate columns out. It also forces Iweight to -1
                            ' instead of using the value received. Text fields go through
                            ' QuoteSqlText; numeric fields are concatenated as-is.
                            mStrsql = "update item set Name = '" & QuoteSqlText(rItem.Name) & "',Barcode='" & QuoteSqlText(rItem.Barcode) & "',Compcode=" & rItem.Compcode & ",Compname='" & QuoteSqlText(rItem.Compname) & "',Pack='" & QuoteSqlText(rItem.Pack) & "',Unit=" & rItem.Unit & ",Expiry='" & QuoteSqlText(rItem.Expiry) & "',Generic='" & QuoteSqlText(rItem.Generic) & "',Saltcode=" & rItem.Saltcode & ",Scm1=" & rItem.Scm1 & ",Scm2=" & rItem.Scm2 & ",Saletype=" & rItem.Saletype & ",status='" & QuoteSqlText(rItem.Status) & "',vdt='" & rItem.Vdt & "',Box=" & rItem.Box & ",Fdis='" & QuoteSqlText(rItem.FDis) & "',FDisP='" & rItem.FDisP & "',Trimname='" & QuoteSqlText(rItem.TrimName) & "',PresReq='" & QuoteSqlText(rItem.PresReq) & "',Vat=" & rItem.VAT & ",Margin=" & rItem.Margin & ",MinQty=" & rItem.MinQty & ",MaxQty=" & rItem.MaxQty & ",ItCase=" & rItem.ItCase & ",Pic='" & QuoteSqlText(rItem.Pic) & "',TaxonMrp='" & QuoteSqlText(rItem.TaxonMrp) & "',ScmPer=" & rItem.ScmPer & ",VatonSrate='" & QuoteSqlText(rItem.VATonSrate) & "',UnitType=" & rItem.UnitType & ",DisContinue='" & QuoteSqlText(rItem.DisContinue) & "',MfgBy='" & QuoteSqlText(rItem.MfgBy) & "',MinGP='" & rItem.MinGP & "',LockScm='" & QuoteSqlText(rItem.LockScm) & "',FullName='" & QuoteSqlText(rItem.FullName) & "',AbrvName='" & QuoteSqlText(rItem.AbrvName) & "',UPCCode='" & QuoteSqlText(rItem.UPCCode) & "',RackNo='" & QuoteSqlText(rItem.RackNo) & "',SBU=" & rItem.SBU & ",LockBilling='" & QuoteSqlText(rItem.LockBilling) & "',CompUPC='" & QuoteSqlText(rItem.CompUPC) & "',ItemType='" & QuoteSqlText(rItem.ItemType) & "',UserId='" & QuoteSqlText(rItem.UserID) & "',Name1='" & QuoteSqlText(rItem.Name1) & "',Name2='" & QuoteSqlText(rItem.Name2) & "',Name3='" & QuoteSqlText(rItem.Name3) & "',Name4='" & QuoteSqlText(rItem.Name4) & "',Name5='" & QuoteSqlText(rItem.Name5) & "',Flag='" & QuoteSqlText(rItem.Flag) & "',IucCode=" & rItem.IucCode & ",ItemGroup='" & rItem.ItemGroup & "',MiscSettings='" & QuoteSqlText(rItem.MiscSettings) & "',ModDt='" & rItem.ModDt & "',RopCode='" & QuoteSqlText(rItem.RopCode) & "',ItBarcode='" & QuoteSqlText(rItem.ItBarcode) & "',SBU1='" & rItem.SBU1 & "',Suppcode=" & iSupp & ",Substitute='" & QuoteSqlText(rItem.Substitute) & "',Iweight=-1,HSNCode='" & QuoteSqlText(rItem.HSNCode) & "',IGST=" & rItem.IGST & ",CGST=" & rItem.CGST & ",SGST=" & rItem.SGST & ",Strength='" & QuoteSqlText(rItem.Strength) & "',saltcode1=" & rItem.Saltcode1 & ",Strength1='" & QuoteSqlText(rItem.Strength1) & "',saltcode2=" & rItem.Saltcode2 & " ,Strength2='" & QuoteSqlText(rItem.Strength2) & "',saltcode3=" & rItem.Saltcode3 & ",Strength3='" & QuoteSqlText(rItem.Strength3) & "',Saltcode4=" & rItem.Saltcode4 & ",Strength4='" & QuoteSqlText(rItem.Strength4) & "',Saltcode5=" & rItem.Saltcode5 & ",Strength5='" & QuoteSqlText(rItem.Strength5) & "',MaxInvQty=" & rItem.MaxInvQty & ",ScmFrom='" & rItem.ScmFrom & "',ScmTo='" & rItem.ScmTo & "',CurrentScm='" & QuoteSqlText(rItem.CurrentScm) & "',DefSaleOnMrpLess='" & QuoteSqlText(rItem.DefSaleOnMrpLess) & "' where code=" & rItem.Code & ""
                            ' The reader must be closed before the next command runs on the same
                            ' connection. Otherwise the command fails because a data reader is
                            ' still open.
                            rsItem.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, db_Trans)

                            ' Each rate is copied only when the local value is still 0, so prices
                            ' already set locally are kept. For example, a local srate of 12.5
                            ' stays 12.5 even if 14 arrives; a local srate of 0 becomes 14.
                            gda.InsertUpdateDeleteRecord("update item set srate=" & rItem.Srate & " where code=" & rItem.Code & " and srate = 0", db_Trans)
                            gda.InsertUpdateDeleteRecord("update item set prate=" & rItem.Prate & " where code=" & rItem.Code & " and prate = 0", db_Trans)
                            gda.InsertUpdateDeleteRecord("update item set costrate=" & rItem.Costrate & " where code=" & rItem.Code & " and costrate = 0", db_Trans)
                            gda.InsertUpdateDeleteRecord("update item set splrate=" & rItem.Splrate & " where code=" & rItem.Code & " and splrate = 0", db_Trans)
                            gda.InsertUpdateDeleteRecord("update item set trate=" & rItem.TRate & " where code=" & rItem.Code & " and trate = 0", db_Trans)
                            gda.InsertUpdateDeleteRecord("update item set mrp=" & rItem.Mrp & " where code=" & rItem.Code & " and mrp = 0", db_Trans)

                        Else

                            ' The insert path writes the rates directly, including Wsrate and
                            ' CostWFQ. It takes IWeight from the payload and sets division to
                            ' '00'.
                            mStrsql = "Insert into Item (code,Barcode,name,Compcode,Compname,Pack,Unit,Expiry,Generic,Saltcode,Prate,Srate,Saletype,Wsrate,status,Vdt,splrate,Mrp,Box,FDis,FDisP,TrimName,PresReq,VAT,Margin,MinQty,MaxQty,ItCase,TRate,Pic,TaxonMrp,ScmPer,IWeight,VATonSrate,UnitType,DisContinue,MfgBy,MinGP,LockScm,FullName,CostWFQ,AbrvName,UPCCode,RackNo,SBU,LockBilling,CompUPC,ItemType,UserID,Name1,Name2,Name3,Name4,Name5,Flag,IucCode,ItemGroup,Costrate,MiscSettings,ModDt,RopCode,ItBarcode,SBU1,SuppCode,substitute,division,HSNCode,IGST,CGST,SGST,Strength,saltcode1,Strength1,saltcode2,Strength2,saltcode3,Strength3,Saltcode4,Strength4,Saltcode5,Strength5,MaxInvQty,ScmFrom,ScmTo,CurrentScm,DefSaleOnMrpLess) values( " & rItem.Code & ",'" & QuoteSqlText(rItem.Barcode) & "','" & QuoteSqlText(rItem.Name) & "'," & rItem.Compcode & ",'" & QuoteSqlText(rItem.Compname) & "','" & QuoteSqlText(rItem.Pack) & "'," & rItem.Unit & ",'" & QuoteSqlText(rItem.Expiry) & "','" & QuoteSqlText(rItem.Generic) & "'," & rItem.Saltcode & "," & rItem.Prate & "," & rItem.Srate & "," & rItem.Saletype & "," & rItem.Wsrate & ",'" & QuoteSqlText(rItem.Status) & "','" & rItem.Vdt & "'," & rItem.Splrate & "," & rItem.Mrp & "," & rItem.Box & ",'" & QuoteSqlText(rItem.FDis) & "'," & rItem.FDisP & ",'" & QuoteSqlText(rItem.TrimName) & "','" & QuoteSqlText(rItem.PresReq) & "'," & rItem.VAT & "," & rItem.Margin & "," & rItem.MinQty & "," & rItem.MaxQty & "," & rItem.ItCase & "," & rItem.TRate & ",'" & QuoteSqlText(rItem.Pic) & "','" & QuoteSqlText(rItem.TaxonMrp) & "'," & rItem.ScmPer & "," & rItem.IWeight & ",'" & QuoteSqlText(rItem.VATonSrate) & "'," & rItem.UnitType & ",'" & QuoteSqlText(rItem.DisContinue) & "','" & QuoteSqlText(rItem.MfgBy) & "'," & rItem.MinGP & ",'" & QuoteSqlText(rItem.LockScm) & "','" & QuoteSqlText(rItem.FullName) & "'," & rItem.CostWFQ & ",'" & QuoteSqlText(rItem.AbrvName) & "','" & QuoteSqlText(rItem.UPCCode) & "','" & QuoteSqlText(rItem.RackNo) & "'," & rItem.SBU & ",'" & QuoteSqlText(rItem.LockBilling) & "','" & QuoteSqlText(rItem.CompUPC) & "','" & QuoteSqlText(rItem.ItemType) & "','" & QuoteSqlText(rItem.UserID) & "','" & QuoteSqlText(rItem.Name1) & "','" & QuoteSqlText(rItem.Name2) & "','" & QuoteSqlText(rItem.Name3) & "','" & QuoteSqlText(rItem.Name4) & "','" & QuoteSqlText(rItem.Name5) & "','" & QuoteSqlText(rItem.Flag) & "'," & rItem.IucCode & "," & rItem.ItemGroup & "," & rItem.Costrate & ",'" & QuoteSqlText(rItem.MiscSettings) & "','" & rItem.ModDt & "','" & QuoteSqlText(rItem.RopCode) & "','" & QuoteSqlText(rItem.ItBarcode) & "'," & rItem.SBU1 & "," & iSupp & ",'" & QuoteSqlText(rItem.Substitute) & "','00','" & QuoteSqlText(rItem.HSNCode) & "'," & rItem.IGST & "," & rItem.CGST & "," & rItem.SGST & ",'" & QuoteSqlText(rItem.Strength) & "'," & rItem.Saltcode1 & ",'" & QuoteSqlText(rItem.Strength1) & "'," & rItem.Saltcode2 & ",'" & QuoteSqlText(rItem.Strength2) & "'," & rItem.Saltcode3 & ",'" & QuoteSqlText(rItem.Strength3) & "'," & rItem.Saltcode4 & ",'" & QuoteSqlText(rItem.Strength4) & "'," & rItem.Saltcode5 & ",'" & QuoteSqlText(rItem.Strength5) & "'," & rItem.MaxInvQty & ",'" & rItem.ScmFrom & "','" & rItem.ScmTo & "','" & QuoteSqlText(rItem.CurrentScm) & "','" & QuoteSqlText(rItem.DefSaleOnMrpLess) & "')"
                            ' Closed before the insert for the same reason as on the update path.
                            rsItem.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, db_Trans)
                            ' A matching itemextra row keyed by itemc is created only for new
                            ' items, in the same transaction, so the item row and its extra row
                            ' are committed or rolled back together.
                            gda.InsertUpdateDeleteRecord("insert into itemextra (itemc) values (" & rItem.Code & ")", db_Trans)

                        End If

                        ' Committing per item means items before a failure stay saved even when a
                        ' later item fails.
                        db_Trans.Commit()

                    Catch Excp As Exception
                        lFailed = True
                        If IsDBNull(db_Trans) = False Then
                            ' Rolls back only while the transaction is still bound to a
                            ' connection; after Commit or Rollback its Connection is Nothing. A
                            ' failure raised by the Commit call itself therefore skips the
                            ' rollback.
                            If db_Trans IsNot Nothing AndAlso db_Trans.Connection IsNot Nothing Then db_Trans.Rollback()
                            ' Writes the item's exception message under the same status-code-based
                            ' file name used elsewhere in this method.
                            CreateTextFile("Errlog_Item_" & mStatusCode.ToString & ".txt", Excp.Message)
                        End If
                    End Try
                Next
                ' The watermark advances only when every item succeeded. Otherwise the next run
                ' re-requests the same range and re-applies items that already succeeded, which
                ' the update path handles. The delete and insert run outside any transaction.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtItem'")
                    ' The new watermark is today's date without a time, so the next request starts
                    ' from the beginning of today.
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtItem','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If


            End If
        Catch Excp As Exception
            ' Catches failures in the watermark read, the request, the JSON parsing and field
            ' conversion. Any of these ends the sync, and the watermark write above does not run.
            CreateTextFile("Errlog_Item_" & mStatusCode.ToString & ".txt", Excp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal; for example,
    ''' O'Neil becomes O''Neil. A Nothing value is returned unchanged, and concatenation then treats
    ''' it as no text.
    ''' </summary>
    Private Shared Function QuoteSqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

End Class
