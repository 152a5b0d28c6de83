Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Data.SqlClient

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form


    Private Sub RET_GetItem()
        Dim lFailed As Boolean
        Dim vTrans As SqlTransaction
        Dim dtJSon As New DataTable
        Dim vcnt As Integer = 1
        Dim drT As SqlDataReader
        ' Holds the generated local code for an insert. It is concatenated into the SQL text, not
        ' passed as a parameter.
        Dim mCode As String = ""
        Dim mSChain As Boolean = False
        Dim mStrBody As String
        Dim pDt As Date

        Dim cItem As DataMember.Items

        Application.DoEvents()

        TimerAPI.Interval = mInterval

        Try
            If CheckForInternetConnection() = False Then
                Exit Sub
            End If

        Catch ex As Exception
            ' A throwing connectivity check is logged and the sync continues; only a False result
            ' stops it.
            CreateTextFile("Errlog_RETItem_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        Try
            drT = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtItem'")
            If drT.HasRows Then
                drT.Read()
                ' Formatting and converting back keeps only the date part.
                pDt = Format(drT.Item("Dt1"), "dd-MMM-yyyy")
            Else
                pDt = CDate("01-Apr-2016")
            End If
            drT.Close()

            ' Builds the same JSON shape as the other syncs, using Chr(34) for the double quotes.
            ' lSuppName is the branch name and lDate is the stored date as dd-MMM-yyyy.
            mStrBody = "{" & Chr(34) & "lSuppName" & Chr(34) & ":" & Chr(34) & gBranchName & Chr(34) & "," & Chr(34) & "lDate" & Chr(34) & ":" & Chr(34) & Format(pDt, "dd-MMM-yyyy") & Chr(34) & "}"

            mStrResponse = methodRequest(mUrlWSGetItems, mStrBody, "POST")
            ' An error status logs the raw response and exits before the date can move, so the
            ' next run repeats the range.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_RETItem_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If
            ' Deserializing to JToken accepts any JSON. If WSItemResult is absent, SelectToken
            ' returns Nothing and the Count check throws into the outer Catch.
            mjToken = JsonConvert.DeserializeObject(Of JToken)(mStrResponse)

            mjArr = mjToken.SelectToken("WSItemResult")

            ' An empty string is not Nothing, so the block below is decided by the array count and
            ' the status range.
            mStrResponse = ""

            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then

                BackgroundWorker1.ReportProgress(mjArr.Count)
                ' Newtonsoft maps each array element onto an Items object by property name.
                Dim cItemList As IList(Of DataMember.Items) = mjArr.ToObject(Of IList(Of DataMember.Items))

                ' The parsed JSON is released once the typed list exists.
                mjobj = Nothing
                mjArr = Nothing
                mjToken = Nothing

                ' mSChain becomes True when any ESMEMBER row exists in ModuleName, whatever its
                ' mValue, even an empty one.
                drT = gda.GetRecords("select isnull(mValue,'') as [mValue] from ModuleName where mCaption = " & Chr(39) & "ESMEMBER" & Chr(39) & "")
                If drT.HasRows Then
                    mSChain = True
                End If
                drT.Close()

                For Each cItem In cItemList
                    ' vcnt starts at 1, and the Double result is rounded to Integer with banker's
                    ' rounding. For 8 items this reports 12, 25, 38, 50, 62, 75, 88 and 100.
                    BackgroundWorker1.ReportProgress(100.0 / cItemList.Count * vcnt)
                    Try
                        If db.State = ConnectionState.Closed Then Connect()

                        ' Each item has its own transaction, so a failing item is rolled back
                        ' alone.
                        vTrans = db.BeginTransaction


                        ' @p0 is the HO Code, @p1 on the fields in this order.
                        Dim lValues() As Object = {cItem.Code, cItem.Name, cItem.Compcode, cItem.Compname, cItem.Pack, cItem.ChainUnit, cItem.Expiry,
                            cItem.Generic, cItem.Saltcode, cItem.Scm1, cItem.Scm2, cItem.Saletype, cItem.Status, cItem.Vdt, cItem.Box,
                            cItem.FDis, cItem.FDisP, cItem.TrimName, cItem.PresReq, cItem.VAT, cItem.Margin, cItem.MinQty, cItem.MaxQty,
                            cItem.ItCase, cItem.Pic, cItem.TaxonMrp, cItem.ScmPer, cItem.VATonSrate, cItem.UnitType, cItem.DisContinue,
                            cItem.MfgBy, cItem.MinGP, cItem.LockScm, cItem.FullName, cItem.AbrvName, cItem.UPCCode, cItem.RackNo,
                            cItem.SBU, cItem.LockBilling, cItem.CompUPC, cItem.ItemType, cItem.UserID, cItem.Name1, cItem.Name2,
                            cItem.Name3, cItem.Name4, cItem.Name5, cItem.Flag, cItem.ItemGroup, cItem.Substitute, cItem.HSNCode,
                            cItem.IGST, cItem.CGST, cItem.SGST, cItem.Strength, cItem.Saltcode1, cItem.Strength1, cItem.Saltcode2,
                            cItem.Strength2, cItem.Saltcode3, cItem.Strength3, cItem.Saltcode4, cItem.Strength4, cItem.Saltcode5,
                            cItem.Strength5, cItem.MaxInvQty, cItem.ScmFrom, cItem.ScmTo, cItem.CurrentScm, cItem.ItemCat, cItem.Barcode,
                            cItem.Prate, cItem.Srate, cItem.Wsrate, cItem.Splrate, cItem.Mrp, cItem.TRate, cItem.IWeight, cItem.CostWFQ,
                            cItem.Costrate}
                        ' The lookup runs on the same transaction and matches the incoming code in
                        ' @p0 against MatchedCodes, not against the local code column.
                        drT = NewCommand("select * from item with (nolock) where MatchedCodes=@p0", vTrans, lValues).ExecuteReader()
                        If drT.HasRows Then
                            ' The update writes @p5 (ChainUnit) into both Unit and ChainUnit,
                            ' forces Iweight to -1, and uses only @p0 to @p69. Barcode and the
                            ' rate and cost fields in @p70 to @p79 are set only on insert, and the
                            ' local code and MatchedCodes stay as they are.
                            mStrsql = "update item set Name = @p1" _
                                & ",Compcode=@p2" _
                                & ",Compname=@p3" _
                                & ",Pack=@p4" _
                                & ",Unit=@p5" _
                                & ",Expiry=@p6" _
                                & ",Generic=@p7" _
                                & ",Saltcode=@p8" _
                                & ",Scm1=@p9" _
                                & ",Scm2=@p10" _
                                & ",Saletype=@p11" _
                                & ",status=@p12" _
                                & ",vdt=@p13" _
                                & ",Box=@p14" _
                                & ",Fdis=@p15" _
                                & ",FDisP=@p16" _
                                & ",Trimname=@p17" _
                                & ",PresReq=@p18" _
                                & ",Vat=@p19" _
                                & ",Margin=@p20" _
                                & ",MinQty=@p21" _
                                & ",MaxQty=@p22" _
                                & ",ItCase=@p23" _
                                & ",Pic=@p24" _
                                & ",TaxonMrp=@p25" _
                                & ",ScmPer=@p26" _
                                & ",VatonSrate=@p27" _
                                & ",UnitType=@p28" _
                                & ",DisContinue=@p29" _
                                & ",MfgBy=@p30" _
                                & ",MinGP=@p31" _
                                & ",LockScm=@p32" _
                                & ",FullName=@p33" _
                                & ",AbrvName=@p34" _
                                & ",UPCCode=@p35" _
                                & ",RackNo=@p36" _
                                & ",SBU=@p37" _
                                & ",LockBilling=@p38" _
                                & ",CompUPC=@p39" _
                                & ",ItemType=@p40" _
                                & ",UserId=@p41" _
                                & ",Name1=@p42" _
                                & ",Name2=@p43" _
                                & ",Name3=@p44" _
                                & ",Name4=@p45" _
                                & ",Name5=@p46" _
                                & ",Flag=@p47" _
                                & ",ItemGroup=@p48" _
                                & ",Substitute=@p49" _
                                & ",Iweight=-1" _
                                & ",HSNCode=@p50" _
                                & ",IGST=@p51" _
                                & ",CGST=@p52" _
                                & ",SGST=@p53" _
                                & ",Strength=@p54" _
                                & ",saltcode1=@p55" _
                                & ",Strength1=@p56" _
                                & ",saltcode2=@p57" _
                                & " ,Strength2=@p58" _
                                & ",saltcode3=@p59" _
                                & ",Strength3=@p60" _
                                & ",Saltcode4=@p61" _
                                & ",Strength4=@p62" _
                                & ",Saltcode5=@p63" _
                                & ",Strength5=@p64" _
                                & ",MaxInvQty=@p65" _
                                & ",ScmFrom=@p66" _
                                & ",ScmTo=@p67" _
                                & ",CurrentScm=@p68" _
                                & ",ChainUnit=@p5" _
                                & ",ItemCat=@p69" _
                                & " where MatchedCodes = @p0"

                            ' The reader is closed before the write because both use the same
                            ' connection.
                            drT.Close()
                            ' The full lValues array is passed again, so every @pN keeps the
                            ' meaning it has in the lookup. A new field should be appended after
                            ' Costrate so the existing numbers stay valid.
                            NewCommand(mStrsql, vTrans, lValues).ExecuteNonQuery()
                        Else
                            drT.Close()
                            ' The local code is one past the highest current code, read inside
                            ' this transaction, and an empty item table gives 1. For a maximum of
                            ' 120 the new item gets 121.
                            mCode = gda.GetRecordsCount("select isnull(max(code),0) + 1 from item", vTrans)

                            ' A new row gets the generated local code in code and the incoming
                            ' code in MatchedCodes. It also gets ChainUnit in both Unit and
                            ' ChainUnit, the IWeight from @p77 rather than -1, and a fixed
                            ' division of '00'.
                            mStrsql = "Insert into Item (code,Barcode,name,Compcode,Compname,Pack,Unit,Expiry,Generic,Saltcode,Prate,Srate,Saletype,Wsrate,status,Vdt,splrate,Mrp,Box,FDis,FDisP,TrimName,PresReq,VAT,Margin,MinQty,MaxQty,ItCase,TRate,Pic,TaxonMrp,ScmPer,IWeight,VATonSrate,UnitType,DisContinue,MfgBy,MinGP,LockScm,FullName,CostWFQ,AbrvName,UPCCode,RackNo,SBU,LockBilling,CompUPC,ItemType,UserID,Name1,Name2,Name3,Name4,Name5,Flag,ItemGroup,Costrate,substitute,division,HSNCode,IGST,CGST,SGST,Strength,saltcode1,Strength1,saltcode2,Strength2,saltcode3,Strength3,Saltcode4,Strength4,Saltcode5,Strength5,MaxInvQty,ScmFrom,ScmTo,CurrentScm,ChainUnit,MatchedCodes,ItemCat) " _
                                    & "values( " & mCode _
                                    & ",@p70" _
                                    & ",@p1" _
                                    & ",@p2" _
                                    & ",@p3" _
                                    & ",@p4" _
                                    & ",@p5" _
                                    & ",@p6" _
                                    & ",@p7" _
                                    & ",@p8" _
                                    & ",@p71" _
                                    & ",@p72" _
                                    & ",@p11" _
                                    & ",@p73" _
                                    & ",@p12" _
                                    & ",@p13" _
                                    & ",@p74" _
                                    & ",@p75" _
                                    & ",@p14" _
                                    & ",@p15" _
                                    & ",@p16" _
                                    & ",@p17" _
                                    & ",@p18" _
                                    & ",@p19" _
                                    & ",@p20" _
                                    & ",@p21" _
                                    & ",@p22" _
                                    & ",@p23" _
                                    & ",@p76" _
                                    & ",@p24" _
                                    & ",@p25" _
                                    & ",@p26" _
                                    & ",@p77" _
                                    & ",@p27" _
                                    & ",@p28" _
                                    & ",@p29" _
                                    & ",@p30" _
                                    & ",@p31" _
                                    & ",@p32" _
                                    & ",@p33" _
                                    & ",@p78" _
                                    & ",@p34" _
                                    & ",@p35" _
                                    & ",@p36" _
                                    & ",@p37" _
                                    & ",@p38" _
                                    & ",@p39" _
                                    & ",@p40" _
                                    & ",@p41" _
                                    & ",@p42" _
                                    & ",@p43" _
                                    & ",@p44" _
                                    & ",@p45" _
                                    & ",@p46" _
                                    & ",@p47" _
                                    & ",@p48" _
                                    & ",@p79" _
                                    & ",@p49" _
                                    & "," & Chr(39) & "00" & Chr(39) _
                                    & ",@p50" _
                                    & ",@p51" _
                                    & ",@p52" _
                                    & ",@p53" _
                                    & ",@p54" _
                                    & ",@p55" _
                                    & ",@p56" _
                                    & ",@p57" _
                                    & ",@p58" _
                                    & ",@p59" _
                                    & ",@p60" _
                                    & ",@p61" _
                                    & ",@p62" _
                                    & ",@p63" _
                                    & ",@p64" _
                                    & ",@p65" _
                                    & ",@p66" _
                                    & ",@p67" _
                                    & ",@p68" _
                                    & ",@p5" _
                                    & ",@p0" _
                                    & ",@p69" _
                                    & ")"
                            NewCommand(mStrsql, vTrans, lValues).ExecuteNonQuery()
                        End If

                        ' Commits only after the single write succeeds; any exception before this
                        ' goes to the rollback below.
                        vTrans.Commit()
                    Catch ex As Exception
                        ' Marks the run so the stored date is not advanced and the failed item is
                        ' asked for again.
                        lFailed = True
                        ' A lookup reader left open by an exception is closed here; Close on a
                        ' reader that is already closed does nothing.
                        If drT IsNot Nothing Then drT.Close()
                        If IsDBNull(vTrans) = False Then
                            ' Connection is Nothing after a commit or rollback, so only a
                            ' transaction still open is rolled back.
                            If vTrans IsNot Nothing AndAlso vTrans.Connection IsNot Nothing Then vTrans.Rollback()
                            CreateTextFile("Errlog_RETItem_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                    ' The counter moves on for failed items too, so the progress still reaches
                    ' 100.
                    vcnt += 1
                Next

                ' The delete and then insert leave one LastSyncDtItem row with today's date. They
                ' run outside any transaction and only when no item failed.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtItem'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtItem','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If

            End If

        Catch ex As Exception
            ' A failure reading the stored date, in the request or in parsing is logged here, and
            ' the date stays unchanged.
            CreateTextFile("Errlog_RETItem_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

    Private Sub RET_GetMasters()
        Dim lFailed As Boolean
        Dim vTrans As SqlTransaction
        Dim dtJSon As New DataTable
        Dim vcnt As Integer = 1
        Dim drT As SqlDataReader
        Dim pDt As Date
        Dim mCode As String = ""
        Dim mStrBody As String

        Dim cMaster As DataMember.Master

        Application.DoEvents()

        TimerAPI.Interval = mInterval

        Try
            If CheckForInternetConnection() = False Then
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


            ' lSlcd comes from mCode, which is never assigned in this method, so every request
            ' sends it as an empty string.
            mStrBody = "{" & Chr(34) & "lSuppName" & Chr(34) & ":" & Chr(34) & gBranchName & Chr(34) & "," & Chr(34) & "lDate" & Chr(34) & ":" & Chr(34) & Format(pDt, "dd-MMM-yyyy") & Chr(34) & "," & Chr(34) & "lSlcd" & Chr(34) & ":" & Chr(34) & mCode & Chr(34) & "}"

            mStrResponse = methodRequest(mUrlWSGetMaster, mStrBody, "POST")
            ' An error status logs the raw response and exits, leaving LastSyncDtMaster as it was.
            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_RETMaster_" & mStatusCode.ToString & ".txt", mStrResponse)
                Exit Sub
            End If
            mjobj = JObject.Parse(mStrResponse)
            ' A missing WSMasterResult gives Nothing here, and the Count check then throws into
            ' the outer Catch.
            mjArr = mjobj.GetValue("WSMasterResult")


            mStrResponse = ""

            If Not mStrResponse Is Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then

                ' The typed list is built before the count is reported. The count is the first
                ' progress value, not a percentage.
                Dim cMasterList As IList(Of DataMember.Master) = mjArr.ToObject(Of IList(Of DataMember.Master))

                BackgroundWorker1.ReportProgress(mjArr.Count)

                mjobj = Nothing
                mjArr = Nothing

                For Each cMaster In cMasterList
                    ' For 3 masters this reports 33, 67 and 100.
                    BackgroundWorker1.ReportProgress(100.0 / cMasterList.Count * vcnt)
                    Try
                        If db.State = ConnectionState.Closed Then Connect()

                        vTrans = db.BeginTransaction

                        ' @p0 is the HO Code, @p1 on the fields in this order.
                        Dim lValues() As Object = {cMaster.Code, cMaster.Name, cMaster.Altercode, cMaster.Address, cMaster.Address1, cMaster.Address2, cMaster.Mobile,
                            cMaster.Email, cMaster.Status, cMaster.TrimName, cMaster.Telephone, cMaster.Telephone1, cMaster.Transport,
                            cMaster.LockDate, cMaster.Under, cMaster.BranchCode, cMaster.MasterType, cMaster.MonthlyTarget, cMaster.FldDec1,
                            cMaster.FldDec2, cMaster.IGST, cMaster.CGST, cMaster.SGST, cMaster.Slcd}
                        ' The lookup matches the local code column against the incoming Code in
                        ' @p0, on the same transaction.
                        drT = NewCommand("select * from master with (nolock) where code=@p0", vTrans, lValues).ExecuteReader()
                        If drT.HasRows Then
                            ' The update leaves Code and Slcd as they are, since Slcd (@p23) is
                            ' written only on insert. SyncTag is cleared with a literal empty
                            ' string rather than a parameter.
                            mStrsql = "update Master set Name = @p1" _
                                      & ",Altercode=@p2" _
                                      & ",Address=@p3" _
                                      & ",Address1=@p4" _
                                      & ",Address2=@p5" _
                                      & ",Mobile=@p6" _
                                      & ",Email=@p7" _
                                      & ",Status=@p8" _
                                      & ",TrimName=@p9" _
                                      & ",Telephone=@p10" _
                                      & ",Telephone1=@p11" _
                                      & ",Transport=@p12" _
                                      & ",LockDate=@p13" _
                                      & ",Under=@p14" _
                                      & ",BranchCode=@p15" _
                                      & ",mastertype=@p16" _
                                      & ",MonthlyTarget=@p17" _
                                      & ",FldDec1=@p18" _
                                      & ",FldDec2=@p19" _
                                      & ",SyncTag=" & Chr(39) & Chr(39) _
                                      & ",IGST=@p20" _
                                      & ",CGST=@p21" _
                                      & ",SGST=@p22" _
                                      & " where code = @p0"
                        Else
                            ' The insert stores the incoming Code as the local Code and sets no
                            ' SyncTag or HOcode. Its column list must stay in the same order as
                            ' the @pN list below.
                            mStrsql = "Insert into Master (Code,Name,Altercode,Slcd,Address,Address1,Address2,Mobile,Email,Status,TrimName,Telephone,Telephone1,Transport,LockDate,Under,BranchCode,mastertype,MonthlyTarget,FldDec1,FldDec2,IGST,CGST,SGST) " _
                                & "values( @p0" _
                                & ",@p1" _
                                & ",@p2" _
                                & ",@p23" _
                                & ",@p3" _
                                & ",@p4" _
                                & ",@p5" _
                                & ",@p6" _
                                & ",@p7" _
                                & ",@p8" _
                                & ",@p9" _
                                & ",@p10" _
                                & ",@p11" _
                                & ",@p12" _
                                & ",@p13" _
                                & ",@p14" _
                                & ",@p15" _
                                & ",@p16" _
                                & ",@p17" _
                                & ",@p18" _
                                & ",@p19" _
                                & ",@p20" _
                                & ",@p21" _
                                & ",@p22" _
                                & ")"
                        End If
                        ' Both branches reach here with the lookup reader still open, so it is
                        ' closed before the write on the same connection.
                        drT.Close()
                        NewCommand(mStrsql, vTrans, lValues).ExecuteNonQuery()
                        ' Commits this record only; the records before it are already committed.
                        vTrans.Commit()

                    Catch ex As Exception
                        ' Flags the failure so LastSyncDtMaster is not advanced and this master is
                        ' asked for again.
                        lFailed = True
                        If drT IsNot Nothing Then drT.Close()
                        If IsDBNull(vTrans) = False Then
                            ' A transaction that was already committed or rolled back has no
                            ' Connection and is skipped.
                            If vTrans IsNot Nothing AndAlso vTrans.Connection IsNot Nothing Then vTrans.Rollback()
                            CreateTextFile("Errlog_RETMaster_" & mStatusCode.ToString & ".txt", ex.Message)
                        End If
                    End Try
                    ' Failed records are counted too, so progress stays aligned with the list
                    ' position.
                    vcnt += 1
                Next

                ' The date advances only when every master was written, using a delete and then an
                ' insert outside any transaction.
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtMaster'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtMaster','" & Format(Now, "dd-MMM-yyyy") & "')")
                End If

            End If

        Catch ex As Exception
            ' Errors outside the record loop are logged, and the stored date is left unchanged.
            CreateTextFile("Errlog_RETMaster_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

End Class
