Imports Newtonsoft.Json.Linq

' The DS unit pull (control.Ptype 'DS'): companies, masters, items and party rates from the HO
' stand-in's store, and the refusal of a main unit.
Public Class DsPullTests
    Private Const Branch As String = "DsUnit"

    ' An HO item with every field DS_GetItem reads (text fields empty, numbers 0).
    Private Shared Function HoItem(ByVal code As Integer, ByVal name As String, ByVal srate As Double, ByVal presReq As String) As JObject
        Dim o As New JObject
        For Each f In "Compname Pack Inclusive Expiry Status Barcode HSNCode TrimName Name1 Name2 Name3 Name4 Name5 Defqty CurrentScm ScmTo ScmFrom".Split(" "c)
            o(f) = ""
        Next
        For Each f In "VAT Unit ItCase ItemCat UnitType ItemGroup CGST SGST IGST GSTCess MaxInvQty FDisP CurrScm1 CurrScm2 Prate Mrp".Split(" "c)
            o(f) = 0
        Next
        ' Compcode 10 ties the item to company 10, the one company in WriteJobStore.
        o("Code") = code : o("Name") = name : o("Compcode") = 10 : o("Srate") = srate : o("PresReq") = presReq
        Return o
    End Function

    Private Shared Function Rate(ByVal slcd As String, ByVal code As String, ByVal rate1 As Double) As Object
        ' Only the first quantity tier is set; a CO rate's CodeChar is stored as given, while an
        ' IT rate's is an HO item code mapped through MatchedCodes, as 'IT 8 4.5' for code 50
        ' shows.
        Return New With {.Slcd = slcd, .CodeChar = code, .Qty1 = 1, .Rate1 = rate1, .Qty2 = 0, .Rate2 = 0.0, .Qty3 = 0, .Rate3 = 0.0, .Periodic = "N", .Datefrom = "", .Dateto = "", .SyncTag = ""}
    End Function

    Private Shared Function RateRows(ByVal db As String) As String
        ' Each stored rate as 'Slcd Itemc Rate1', ordered by Slcd then Itemc and joined with '|',
        ' so a test can check the whole table in one string.
        Return Joined(db, "select concat(Slcd, ' ', Itemc, ' ', Rate1) from partyrates order by Slcd, Itemc", "|")
    End Function

    Private Shared Sub NewDsDb(ByVal db As String)
        NewBranchDb(db, Branch, "DS")
        WriteSettings(db, Branch)
    End Sub

    Private Shared Sub WriteJobStore()
        WriteStore(New With {
            .DS_getcompany = {New With {.Code = 10, .Name = "Acme", .Altercode = "AC"}},
            .DS_getmaster = {New With {.Altercode = "M1", .Slcd = "HS", .Name = "Mast", .IGST = 12, .CGST = 6, .SGST = 6, .TrimName = "MAST"}},
            .DS_getitems = {HoItem(50, "Tab", 12.5, "N")},
            .DS_getpartyrates = {Rate("CO", "10", 3.5), Rate("IT", "50", 4.5)}})
    End Sub

    <Fact>
    Public Sub PullsCompaniesMastersItemsAndPartyRates()
        NewDsDb("DsPullJob")
        ' With local item 7 present, the pulled item takes code 8, the maximum 7 plus 1, rather
        ' than its HO code 50.
        Exec("DsPullJob", "insert into item (Code, Name) values (7, 'Local')")
        WriteJobStore()
        SyncOnce()
        Assert.Equal("Acme", Scalar("DsPullJob", "select Name from company where Code = 10"))
        ' The master is given local code 1 while its Altercode M1 is kept from the store.
        Assert.Equal("1 HS Mast", Scalar("DsPullJob", "select concat(Code, ' ', Slcd, ' ', Name) from master where Altercode = 'M1'"))
        ' New local code max + 1, the HO code kept in MatchedCodes, the HO company code.
        Dim item As DataRow = Rows("DsPullJob", "select Code, Compcode, Srate from item where MatchedCodes = 50").Rows(0)
        Assert.Equal({8, 10, 12.5}, {CDbl(item("Code")), CDbl(item("Compcode")), CDbl(item("Srate"))})
        ' CO 10 keeps Itemc 10 as sent; the IT rate for HO item 50 lands on local item 8.
        Assert.Equal("CO 10 3.5|IT 8 4.5", RateRows("DsPullJob"))
        For Each m In {"LastSyncDtCompany", "LastSyncDtMaster", "LastSyncDtItem"}
            Assert.Equal(Today, SyncDate("DsPullJob", m).Value)
        Next
    End Sub

    <Fact>
    Public Sub MainUnitIsRefusedAndNothingPulled()
        NewDsDb("DsPullMain")
        ' An ldgr row of Type BT with Wr 'M' makes this database a main unit, which the DS pull
        ' refuses.
        Exec("DsPullMain", "insert into ldgr (Type, Wr) values ('BT', 'M')")
        WriteJobStore()
        SyncOnce()
        Assert.Equal("Not allowed in Main Unit", ErrLog("Errlog_InvalidUnit.txt"))
        ' Four counts added, so 0 means no company, master, item or party rate was written.
        Assert.Equal(0, CInt(Scalar("DsPullMain", "select (select count(*) from company) + (select count(*) from master) + (select count(*) from item) + (select count(*) from partyrates)")))
    End Sub

    <Fact>
    Public Sub PartyRatesNotSentAreSweptAndAnEmptyAnswerKeepsThem()
        NewDsDb("DsPullRates")
        Exec("DsPullRates", "insert into item (Code, Name, MatchedCodes) values (1, 'A', 50)")
        ' CO 10 and IT 1 (item 1 is HO item 50) match the rates sent below; CO 11 and IT 2 match
        ' none.
        Exec("DsPullRates", "insert into partyrates (Slcd, Itemc, Acno, Rate1) values ('CO', 10, 0, 1), ('CO', 11, 0, 1), ('IT', 1, 0, 1), ('IT', 2, 0, 1)")
        WriteStore(New With {.DS_getpartyrates = {Rate("CO", "10", 3.5), Rate("IT", "50", 4.5)}})
        Using p As New Program
            p.Synchronise()
            ' Sent rates updated in place, the others removed, the mark reset to 0.
            Assert.Equal("CO 10 3.5|IT 1 4.5", RateRows("DsPullRates"))
            Assert.Equal(0, CInt(Scalar("DsPullRates", "select count(*) from partyrates where Acno <> 0")))
            ' No company rates sent: the stored ones stay.
            WriteStore(New With {.DS_getpartyrates = {Rate("IT", "50", 6)}})
            p.Synchronise()
        End Using
        ' After the second round CO 10 is kept and IT 1 has the new rate 6.
        Assert.Equal("CO 10 3.5|IT 1 6", RateRows("DsPullRates"))
    End Sub

    ' A rate or item the database refuses (a date out of range) sweeps no stored rate and keeps
    ' the item sync date, so both are asked for again.
    <Fact>
    Public Sub FailedRateSweepsNothingAndFailedItemKeepsTheSyncDate()
        NewDsDb("DsPullFail")
        ' All four rows start at rate 1, so an unchanged string at the end shows that none was
        ' updated or deleted.
        Exec("DsPullFail", "insert into partyrates (Slcd, Itemc, Acno, Rate1) values ('CO', 10, 0, 1), ('CO', 11, 0, 1), ('IT', 0, 0, 1), ('IT', 2, 0, 1)")
        Dim badRates As New List(Of JObject)
        For Each r In {Rate("CO", "10", 3.5), Rate("IT", "50", 4.5)}
            badRates.Add(JObject.FromObject(r))
            ' 01-Jan-1700 lies before 1753, outside the database's date range, so writing any of
            ' these rates fails.
            badRates.Last()("Datefrom") = "01-Jan-1700"
        Next
        Dim badItem As JObject = HoItem(50, "Tab", 12.5, "N")
        badItem("ScmTo") = "01-Jan-1700"
        WriteStore(New With {.DS_getpartyrates = badRates, .DS_getitems = {badItem}})
        SyncOnce()
        Assert.Equal("CO 10 1|CO 11 1|IT 0 1|IT 2 1", RateRows("DsPullFail"))
        Assert.Equal(0, Scalar("DsPullFail", "select count(*) from item"))
        Assert.Null(SyncDate("DsPullFail", "LastSyncDtItem"))
    End Sub

    <Fact>
    Public Sub PresentCompanyAndItemAreUpdatedAndFifoRateKeyedThroughMatchedCodes()
        NewDsDb("DsPullUpd")
        Exec("DsPullUpd", "insert into company (Code, Name, SyncTag) values (10, 'Old', 'X')")
        ' Item 1 is HO item 50; item 50 is another item (HO item 99).
        Exec("DsPullUpd", "insert into item (Code, Name, MatchedCodes) values (1, 'Old', 50), (50, 'Other', 99)")
        ' A and B are item 1's batches, A with stock 5 and B with none; C is item 50's, which
        ' stands for HO item 99, so taking HO code 50 as a local code would hit C.
        Exec("DsPullUpd", "insert into fifo (Itemc, Batch, Bqty, Srate) values (1, 'A', 5, 1), (1, 'B', 0, 1), (50, 'C', 5, 1)")
        WriteStore(New With {.DS_getcompany = {New With {.Code = 10, .Name = "New", .SyncTag = "S"}}, .DS_getitems = {HoItem(50, "New", 12.5, "Y")}})
        SyncOnce()
        ' One company row, renamed New, its SyncTag empty although the store sent 'S'.
        Assert.Equal("1 New ", Scalar("DsPullUpd", "select concat(count(*), ' ', max(Name), ' ', max(SyncTag)) from company"))
        ' Item 1 takes the HO name and rate; item 50 is left alone, its null Srate shown as empty
        ' by isnull.
        Assert.Equal("1 New 12.5|50 Other ", Joined("DsPullUpd", "select concat(Code, ' ', Name, ' ', isnull(Srate, '')) from item order by Code", "|"))
        ' Only item 1's batches in stock get the rate.
        Assert.Equal("A 12.5|B 1|C 1", Joined("DsPullUpd", "select concat(Batch, ' ', Srate) from fifo order by Batch", "|"))
    End Sub
End Class
