' RET pull (control.Ptype 'RET', ModuleName ESWEBITEMSYNC str1 'U'): companies, masters, salts
' and items, kept under the HO codes (items under MatchedCodes).
Public Class RetPullTests
    Private Const Db As String = "RetPullTests"

    Private Sub Run(ByVal seed As String, Optional ByVal store As Object = Nothing, Optional ByVal locale As String = Nothing)
        NewBranchDb(Db, "RetBranch", "RET")
        Exec(Db, "insert into modulename (mCaption, Str1) values ('ESWEBITEMSYNC', 'U')")
        If seed <> "" Then Exec(Db, seed)
        ' Item 899 has a text field with no value; texts with an apostrophe are stored as they are.
        WriteStore(If(store, New With {
            .WS_getcompany = {New With {.Code = 50, .Altercode = "C1", .Name = "Comp", .RateDiffCNdt = "2020-01-01"}},
            .WS_getmaster = {New With {.Code = 11, .Slcd = "HC", .Altercode = "H1", .Name = "Hsn's", .IGST = 12, .LockDate = "2020-01-01"}},
            .WS_getsalt = {New With {.Code = 5, .Name = "Salt"}},
            .WS_getitems = {WsPullTests.Item(899, Nothing), WsPullTests.Item(900, "Tab's")}}))
        WriteSettings(Db, "RetBranch")
        SyncOnce(locale)
    End Sub

    <Fact>
    Public Sub PullsCompaniesMastersSaltsAndItems()
        Run("")
        Assert.Equal("50|C1|Comp", Joined(Db, "select Code, Altercode, Name from company"))
        Assert.Equal("11|HC|H1|Hsn's|12", Joined(Db, "select Code, Slcd, Altercode, Name, IGST from master"))
        Assert.Equal("5|Salt", Joined(Db, "select Code, Name from salt"))
        Assert.Equal("1|899|;2|900|Tab's", Joined(Db, "select Code, MatchedCodes, Name from item order by Code"))
    End Sub

    ' Rows already holding the HO code are updated in place, not added again.
    <Fact>
    Public Sub RowsWithTheHoCodeAreUpdated()
        Run("insert into company (Code, Altercode, Name) values (50, 'OLD', 'Old');" &
            "insert into master (Code, Altercode, Name) values (11, 'OLD', 'Old');" &
            "insert into salt (Code, Name) values (5, 'Old');" &
            "insert into item (Code, MatchedCodes, Name) values (3, 900, 'Old')")
        Assert.Equal("50|C1|Comp", Joined(Db, "select Code, Altercode, Name from company"))
        Assert.Equal("11|H1|Hsn's", Joined(Db, "select Code, Altercode, Name from master"))
        Assert.Equal("5|Salt", Joined(Db, "select Code, Name from salt"))
        Assert.Equal("3|900|Tab's;4|899|", Joined(Db, "select Code, MatchedCodes, Name from item order by Code"))
    End Sub

    ' A record the database refuses (a date out of range) keeps its part's sync date, so the next
    ' run asks for it again.
    <Fact>
    Public Sub FailingRecordKeepsTheSyncDate()
        Dim item As Dictionary(Of String, Object) = WsPullTests.Item(900, "Tab")
        item("Vdt") = "1700-01-01"
        Run("", New With {
            .WS_getcompany = {New With {.Code = 50, .Altercode = "C1", .Name = "Comp", .RateDiffCNdt = "1700-01-01"}},
            .WS_getmaster = {New With {.Code = 11, .Slcd = "HC", .Altercode = "H1", .LockDate = "1700-01-01"}},
            .WS_getitems = {item}})
        Assert.Equal(0, CInt(Scalar(Db, "select (select count(*) from company) + (select count(*) from master) + (select count(*) from item)")))
        For Each m In {"LastSyncDtCompany", "LastSyncDtMaster", "LastSyncDtItem"}
            Assert.Null(SyncDate(Db, m))
        Next
    End Sub

    ' A machine with day-first dates still asks from the stored date: 5 March, not 3 May.
    <Fact>
    Public Sub DayFirstMachineAsksForCompaniesFromTheStoredDate()
        Run("insert into modulename (mCaption, Dt1) values ('LastSyncDtCompany', '2026-03-05')",
            New With {.WS_getcompany = {New With {.Code = 50, .Altercode = "C1", .Name = "Comp", .RateDiffCNdt = "2020-01-01", .Updated_at = "2026-04-01"}}}, "en_GB.UTF-8")
        Assert.Equal("C1", Joined(Db, "select Altercode from company"))
    End Sub
End Class
