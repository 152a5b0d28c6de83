Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading

Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    Private Sub DS_GetItem()
        Dim lFailed As Boolean

        Dim dr As SqlDataReader
        Dim rbDate As Date
        Dim jString As String
        Dim dTable As DataTable = New DataTable()
        Dim mcnt As Integer = 1
        Application.DoEvents()
        TimerAPI.Interval = mInterval

        Dim stTran As SqlTransaction
        Dim mCurrSNo As Long

        Try
            If CheckForInternetConnection() = False Then Exit Sub
        Catch ex As Exception
            CreateTextFile("Errlog_DSItem_" & mStatusCode.ToString + ".txt", ex.Message)
        End Try

        Try
            dr = gda.GetRecords("select Dt1 from modulename where mCaption='LastSyncDtItem'")
            If dr.HasRows = True Then
                dr.Read()
                rbDate = Format(dr("Dt1"), "dd-MMM-yyyy")
            Else
                rbDate = "01-Apr-2016"
            End If
            dr.Close()

            jString = "{""lSuppName"":""" & gBranchName & """,""lDate"":""" & Format(rbDate, "dd-MMM-yyyy") & """}"
            mStrResponse = methodRequest(mUrlDSGetItems, jString, "POST")

            If CheckStatusErr() = True Then
                CreateTextFile("Errlog_DSItem_" & mStatusCode.ToString + ".txt", mStrResponse)
                Exit Sub
            End If

            mjobj = JObject.Parse(mStrResponse)
            mjArr = mjobj.GetValue("DS_getitemsResult")

            If mStrResponse IsNot Nothing And mjArr.Count > 0 And mStatusCode >= 200 And mStatusCode < 300 Then


                BackgroundWorker1.ReportProgress(mjArr.Count)

                dTable = JsonConvert.DeserializeObject(Of DataTable)(mjArr.ToString)
                For Each dRow As DataRow In dTable.Rows
                    BackgroundWorker1.ReportProgress((100 / mjArr.Count) * mcnt)
                    Try
                        If db.State = ConnectionState.Closed Then Call Connect()
                        stTran = db.BeginTransaction()
                        dr = gda.GetRecords("select * from item with (nolock) where MatchedCodes=" & dRow("Code"), stTran)
                        If dr.HasRows = True Then
                            mStrsql = "update item set Name = '" & dRow.Item("Name").ToString.Replace("'", "''") & "'" _
                                & ",Compcode=" & dRow.Item("Compcode") _
                                & ",Compname='" & dRow.Item("Compname").ToString.Replace("'", "''") & "'" _
                                & ",Pack='" & dRow.Item("Pack").ToString.Replace("'", "''") & "'" _
                                & ",Vat=" & dRow.Item("VAT") _
                                & ",Unit=" & dRow.Item("Unit") _
                                & ",ItCase=" & dRow.Item("ItCase") _
                                & ",Inclusive='" & dRow.Item("Inclusive").ToString.Replace("'", "''") & "'" _
                                & ",Expiry='" & dRow.Item("Expiry").ToString.Replace("'", "''") & "'" _
                                & ",status='" & dRow.Item("Status").ToString.Replace("'", "''") & "'" _
                                & ",ItemCat=" & dRow.Item("ItemCat") _
                                & ",UnitType=" & dRow.Item("UnitType") _
                                & "" _
                                & ",ItemGroup=" & dRow.Item("ItemGroup") _
                                & ",Barcode='" & dRow.Item("Barcode").ToString.Replace("'", "''") & "' " _
                                & ",HSNCode='" & dRow.Item("HSNCode").ToString.Replace("'", "''") & "'" _
                                & ",CGST=" & dRow.Item("CGST") _
                                & ",SGST=" & dRow.Item("SGST") _
                                & ",IGST=" & dRow.Item("IGST") _
                                & ",GSTCess=" & dRow.Item("GSTCess") _
                                & ",TrimName='" & dRow.Item("TrimName").ToString.Replace("'", "''") & "'" _
                                & ",Name1='" & dRow.Item("Name1").ToString.Replace("'", "''") & "'" _
                                & ",Name2='" & dRow.Item("Name2").ToString.Replace("'", "''") & "'" _
                                & ",Name3='" & dRow.Item("Name3").ToString.Replace("'", "''") & "'" _
                                & ",Name4='" & dRow.Item("Name4").ToString.Replace("'", "''") & "'" _
                                & ",Name5='" & dRow.Item("Name5").ToString.Replace("'", "''") & "'" _
                                & ",Defqty='" & dRow.Item("Defqty").ToString.Replace("'", "''") & "'" _
                                & ",PresReq='" & dRow.Item("PresReq").ToString.Replace("'", "''") & "'" _
                                & ",MaxInvQty=" & dRow.Item("MaxInvQty").ToString _
                                & ",Fdisp=" & dRow.Item("FDisP").ToString _
                                & ",currentScm='" & dRow.Item("CurrentScm").ToString.Replace("'", "''") & "'" _
                                & ",ScmTo='" & dRow.Item("ScmTo").ToString.Replace("'", "''") & "'" _
                                & ",ScmFrom='" & dRow.Item("ScmFrom").ToString.Replace("'", "''") & "'" _
                                & ",CurrScm1=" & dRow.Item("CurrScm1").ToString _
                                & ",CurrScm2=" & dRow.Item("CurrScm2").ToString _
                                & " where MatchedCodes=" & dRow.Item("Code")
                            dr.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, stTran)

                            gda.InsertUpdateDeleteRecord("update item set srate=" & dRow.Item("Srate") & " where MatchedCodes=" & dRow.Item("Code"), stTran)
                            gda.InsertUpdateDeleteRecord("update item set prate=" & dRow.Item("Prate") & " where MatchedCodes=" & dRow.Item("Code"), stTran)
                            gda.InsertUpdateDeleteRecord("update item set mrp=" & dRow.Item("Mrp") & " where MatchedCodes=" & dRow.Item("Code"), stTran)

                            If dRow.Item("PresReq").ToString = "Y" Then
                                gda.InsertUpdateDeleteRecord("update fifo set srate=" & dRow.Item("Srate") & " where itemc in (select code from item where MatchedCodes=" & dRow.Item("Code") & ") and bqty <> 0", stTran)
                            End If
                        Else

                            mCurrSNo = gda.GetRecordsCount("select isnull(max(code),0) + 1 from item", stTran)
                            mStrsql = "Insert into Item (code,name,expiry,compcode,compname,pack,vat,unit,itcase,inclusive,status,itemcat,unittype,itemgroup,prate,srate,mrp,barcode,hsncode,cgst,sgst,igst,gstcess,Trimname,Name1,Name2,Name3,Name4,Name5,MatchedCodes,saletype,BarcodeQty,Defqty,PresReq,MaxInvQty,Fdisp,currentScm,ScmTo,ScmFrom,CurrScm1,CurrScm2) values(" _
                                & " " & mCurrSNo & ",'" & dRow.Item("Name").ToString.Replace("'", "''") & "','" & dRow.Item("Expiry").ToString.Replace("'", "''") & "'," & dRow.Item("Compcode").ToString _
                                & ",'" & dRow.Item("Compname").ToString.Replace("'", "''") & "'" _
                                & ",'" & dRow.Item("Pack").ToString.Replace("'", "''") & "'," & dRow.Item("Vat") _
                                & "," & dRow.Item("Unit") _
                                & "," & dRow.Item("ItCase") _
                                & ",'" & dRow.Item("Inclusive").ToString.Replace("'", "''") & "','" & dRow.Item("Status").ToString.Replace("'", "''") & "'" _
                                & "," & dRow.Item("ItemCat").ToString _
                                & "," & dRow.Item("UnitType") _
                                & "," & dRow.Item("ItemGroup").ToString _
                                & "," & dRow.Item("Prate") _
                                & "," & dRow.Item("Srate") _
                                & "," & dRow.Item("Mrp") _
                                & ",'" & dRow.Item("Barcode").ToString.Replace("'", "''") & "'" _
                                & ",'" & dRow.Item("HSNCode").ToString.Replace("'", "''") & "'," & dRow.Item("CGST") _
                                & "," & dRow.Item("SGST") _
                                & "," & dRow.Item("IGST") _
                                & "," & dRow.Item("GSTCess") _
                                & ",'" & dRow.Item("TrimName").ToString.Replace("'", "''") _
                                & "','" & dRow.Item("Name1").ToString.Replace("'", "''") _
                                & "','" & dRow.Item("Name2").ToString.Replace("'", "''") _
                                & "','" & dRow.Item("Name3").ToString.Replace("'", "''") _
                                & "','" & dRow.Item("Name4").ToString.Replace("'", "''") _
                                & "','" & dRow.Item("Name5").ToString.Replace("'", "''") _
                                & "'," & dRow.Item("Code") _
                                & ",1,1,'" & dRow.Item("Defqty").ToString.Replace("'", "''") & "','" & dRow.Item("PresReq").ToString.Replace("'", "''") & "'," & dRow.Item("MaxInvQty").ToString _
                                & "," & dRow.Item("FDisP").ToString & ",'" & dRow.Item("CurrentScm").ToString.Replace("'", "''") & "','" & dRow.Item("ScmTo").ToString.Replace("'", "''") _
                                & "','" & dRow.Item("ScmFrom").ToString.Replace("'", "''") & "'," & dRow.Item("CurrScm1").ToString & "," & dRow.Item("CurrScm2").ToString & ")"
                            dr.Close()
                            gda.InsertUpdateDeleteRecord(mStrsql, stTran)
                        End If
                        stTran.Commit()
                    Catch ex As Exception
                        lFailed = True
                        If dr IsNot Nothing Then dr.Close()
                        If IsDBNull(stTran) = False Then
                            If stTran IsNot Nothing AndAlso stTran.Connection IsNot Nothing Then stTran.Rollback()
                            CreateTextFile("Errlog_DSItem_" & mStatusCode.ToString + ".txt", ex.Message)
                        End If
                    End Try
                    mcnt = mcnt + 1
                Next
                If Not lFailed Then
                    gda.InsertUpdateDeleteRecord("delete from modulename where mCaption='LastSyncDtItem'")
                    gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Dt1) values('LastSyncDtItem','" & Format(Now(), "dd-MMM-yyyy") & "')")
                End If


            End If
        Catch ex As Exception
            CreateTextFile("Errlog_DSItem_" & mStatusCode.ToString + ".txt", ex.Message)
        End Try
    End Sub

End Class
