' RET pull (control.Ptype 'RET', ModuleName ESWEBITEMSYNC str1 'U'): companies, masters, salts
' and items, kept under the HO codes (items under MatchedCodes).
Public Class RetPullTests
    Private Const Db As String = "RetPullTests"

    Private Sub Run(ByVal seed As String)
        NewBranchDb(Db, "RetBranch", "RET")
        Exec(Db, "insert into modulename (mCaption, Str1) values ('ESWEBITEMSYNC', 'U')")
        If seed <> "" Then Exec(Db, seed)
        WriteStore(New With {
            .WS_getcompany = {New With {.Code = 50, .Altercode = "C1", .Name = "Comp", .RateDiffCNdt = "2020-01-01"}},
            .WS_getmaster = {New With {.Code = 11, .Slcd = "HC", .Altercode = "H1", .Name = "Hsn", .IGST = 12, .LockDate = "2020-01-01"}},
            .WS_getsalt = {New With {.Code = 5, .Name = "Salt"}},
            .WS_getitems = {WsPullTests.Item(900, "Tab")}})
        WriteSettings(Db, "RetBranch")
        SyncOnce()
    End Sub

    <Fact>
    Public Sub PullsCompaniesMastersSaltsAndItems()
        Run("")
        Assert.Equal("50|C1|Comp", Joined(Db, "select Code, Altercode, Name from company"))
        Assert.Equal("11|HC|H1|12", Joined(Db, "select Code, Slcd, Altercode, IGST from master"))
        Assert.Equal("5|Salt", Joined(Db, "select Code, Name from salt"))
        Assert.Equal("1|900|Tab", Joined(Db, "select Code, MatchedCodes, Name from item"))
    End Sub

    ' Rows already holding the HO code are updated in place, not added again.
    <Fact>
    Public Sub RowsWithTheHoCodeAreUpdated()
        Run("insert into company (Code, Altercode, Name) values (50, 'OLD', 'Old');" &
            "insert into master (Code, Altercode, Name) values (11, 'OLD', 'Old');" &
            "insert into salt (Code, Name) values (5, 'Old');" &
            "insert into item (Code, MatchedCodes, Name) values (3, 900, 'Old')")
        Assert.Equal("50|C1|Comp", Joined(Db, "select Code, Altercode, Name from company"))
        Assert.Equal("11|H1|Hsn", Joined(Db, "select Code, Altercode, Name from master"))
        Assert.Equal("5|Salt", Joined(Db, "select Code, Name from salt"))
        Assert.Equal("3|900|Tab", Joined(Db, "select Code, MatchedCodes, Name from item"))
    End Sub
End Class
