' WS pull (control.Ptype 'WS', ModuleName ESWEBITEMSYNC str1 'U', a branch outside the HO
' branch names): company groups, companies, HSN/IC/TP masters, salts and items; with TPSettings
' WEBSYNC holding #BGL the balance-sheet groups, with #BSL the SL/GL accounts and their extras.
Public Class WsPullTests
    Private Const Db As String = "WsPullTests"

    ''' <summary>An HO item record: every text field present (the item pull reads each with .ToString).</summary>
    Public Shared Function Item(ByVal code As Integer, ByVal name As String) As Dictionary(Of String, Object)
        Dim d As New Dictionary(Of String, Object)
        For Each f In GetType(DataMember.Items).GetFields()
            If f.FieldType Is GetType(String) Then d(f.Name) = ""
        Next
        d("Code") = code : d("Name") = name : d("ChainUnit") = "1"
        d("Vdt") = "2020-01-01" : d("ScmFrom") = "2020-01-01" : d("ScmTo") = "2020-01-01"
        Return d
    End Function

    Private Sub Run(ByVal webSync As String, ByVal store As Object, Optional ByVal seed As String = "", Optional ByVal locale As String = Nothing)
        NewBranchDb(Db, "WsBranch", "WS")
        Exec(Db, "insert into modulename (mCaption, Str1) values ('ESWEBITEMSYNC', 'U')")
        Exec(Db, "insert into tpsettings (TPName, WebSync) values ('WEBSYNC', @p0)", webSync)
        Exec(Db, "insert into groupmst (Code, Altercode, Name) values (5, 'OLD', 'Old')")
        If seed <> "" Then Exec(Db, seed)
        WriteStore(store)
        WriteSettings(Db, "WsBranch")
        SyncOnce(locale)
    End Sub

    ' Texts with an apostrophe are stored as they are; an account extra's CustCat is the local
    ' code of its CC master.
    <Fact>
    Public Sub PullsMastersItemsGroupsAndAccounts()
        Run("#BGL#BSL", New With {
            .WS_getcompgroup = {New With {.Code = 7, .Name = "Grp"}},
            .WS_getcompany = {New With {.Code = 50, .Altercode = "C'1", .Name = "O'Comp", .CompGroup = 7, .RateDiffCNdt = "2020-01-01"}},
            .WS_getmaster = {New With {.Code = 11, .Slcd = "HC", .Altercode = "H1", .Name = "Hsn", .IGST = 12, .LockDate = "2020-01-01"},
                             New With {.Code = 12, .Slcd = "IC", .Altercode = "I1", .Name = "Ic", .LockDate = "2020-01-01"},
                             New With {.Code = 13, .Slcd = "TP", .Altercode = "T1", .Name = "Tp", .LockDate = "2020-01-01"}},
            .WS_getsalt = {New With {.Code = 5, .Name = "Salt's"}},
            .WS_getitems = {Item(900, "Tab")},
            .WS_getbalancesheet = {New With {.Altercode = "B'G1", .Name = "Bal"}},
            .WS_getsl_gl = {New With {.Code = 77, .Altercode = "A1", .Slcd = "SL", .Name = "Acc's", .Groupcode = "B'G1", .DLExpiry = "2020-01-01", .OpDate = "2020-01-01"}},
            .WS_getacmextra = {New With {.Code = 77, .Slcd = "SL", .NarcoLicence = "NL", .PIN = 560001, .CCAltercode = "CC1"}}},
            "insert into master (Code, Altercode, Slcd) values (9, 'CC1', 'CC')")
        Assert.Equal("Grp", Scalar(Db, "select Name from companygroup where Code = 7"))
        Assert.Equal("1|C'1|O'Comp|7", Joined(Db, "select Code, Altercode, Name, CompGroup from company"))
        Assert.Equal("10|HC|H1|11|12;11|IC|I1|12|;12|TP|T1|13|", Joined(Db, "select Code, Slcd, Altercode, HOcode, IGST from master where Slcd <> 'CC' order by Code"))
        Assert.Equal("Salt's", Scalar(Db, "select Name from salt where Code = 5"))
        Assert.Equal("1|900|Tab", Joined(Db, "select Code, MatchedCodes, Name from item"))
        Assert.Equal(1001, Scalar(Db, "select Code from groupmst where Altercode = 'B''G1'"))
        Assert.Equal("1|SL|1001|77|Acc's", Joined(Db, "select Code, Slcd, Groupcode, HOCode, Name from acm where Altercode = 'A1'"))
        Assert.Equal("1|77|NL|560001|9", Joined(Db, "select Code, HoCode, NarcoLicence, PIN, CustCat from acmextra"))
        Assert.Null(ErrLog("Errlog_InvalidDetails.txt"))
    End Sub

    ' #BGL only: existing groups keep their code, new ones start at 1001 and then follow the max;
    ' no SL/GL accounts are pulled.
    <Fact>
    Public Sub NewBalanceSheetGroupsStartAt1001AndNoAccountsWithoutBsl()
        Run("#BGL", New With {
            .WS_getbalancesheet = {New With {.Altercode = "OLD", .Name = "Renamed"}, New With {.Altercode = "BG1", .Name = "B1"}, New With {.Altercode = "BG2", .Name = "B2"}},
            .WS_getsl_gl = {New With {.Code = 77, .Altercode = "A1", .Slcd = "SL", .Name = "Acc", .DLExpiry = "2020-01-01", .OpDate = "2020-01-01"}}})
        Assert.Equal("5|OLD|Renamed;1001|BG1|B1;1002|BG2|B2", Joined(Db, "select Code, Altercode, Name from groupmst order by Code"))
        Assert.Equal(0, Scalar(Db, "select count(*) from acm"))
    End Sub

    ' #BSL only: an account extra with no matching account writes nothing and repeats no earlier
    ' statement (the SL/GL account insert); no balance-sheet groups are pulled.
    <Fact>
    Public Sub AcmExtraWithoutItsAccountWritesNothingAndNoGroupsWithoutBgl()
        Run("#BSL", New With {
            .WS_getbalancesheet = {New With {.Altercode = "BG1", .Name = "B1"}},
            .WS_getsl_gl = {New With {.Code = 77, .Altercode = "A1", .Slcd = "SL", .Name = "Acc", .DLExpiry = "2020-01-01", .OpDate = "2020-01-01"}},
            .WS_getacmextra = {New With {.Code = 99, .Slcd = "SL", .NarcoLicence = "NL"}}})
        Assert.Equal("1|A1", Joined(Db, "select Code, Altercode from acm"))
        Assert.Equal("1|77|", Joined(Db, "select Code, HoCode, isnull(NarcoLicence, '') from acmextra"))
        Assert.Equal(1, Scalar(Db, "select count(*) from groupmst"))
    End Sub

    ' A record the database refuses (a date out of range) keeps its part's sync date, so the next
    ' run asks for it again.
    <Fact>
    Public Sub FailingRecordKeepsTheSyncDate()
        Run("#BSL", New With {
            .WS_getcompany = {New With {.Code = 50, .Altercode = "C1", .Name = "Comp", .RateDiffCNdt = "1700-01-01"}},
            .WS_getmaster = {New With {.Code = 11, .Slcd = "HC", .Altercode = "H1", .LockDate = "1700-01-01"},
                             New With {.Code = 12, .Slcd = "IC", .Altercode = "I1", .LockDate = "1700-01-01"},
                             New With {.Code = 13, .Slcd = "TP", .Altercode = "T1", .LockDate = "1700-01-01"}},
            .WS_getsl_gl = {New With {.Code = 77, .Altercode = "A1", .Slcd = "SL", .DLExpiry = "1700-01-01", .OpDate = "2020-01-01"}}})
        Assert.Equal(0, CInt(Scalar(Db, "select (select count(*) from company) + (select count(*) from master) + (select count(*) from acm)")))
        For Each m In {"LastSyncDtCompany", "LastSyncDtHSN", "LastSyncDtIC", "LastSyncDtTP", "LastSyncDtAcmSLGL"}
            Assert.Null(SyncDate(Db, m))
        Next
    End Sub

    ' A machine with day-first dates still asks from the stored date: 5 March, not 3 May.
    <Fact>
    Public Sub DayFirstMachineAsksForAccountsFromTheStoredDate()
        Run("#BSL", New With {.WS_getsl_gl = {New With {.Code = 77, .Altercode = "A1", .Slcd = "SL", .DLExpiry = "2020-01-01", .OpDate = "2020-01-01", .Updated_at = "2026-04-01"}}},
            "insert into modulename (mCaption, Dt1) values ('LastSyncDtAcmSLGL', '2026-03-05')", "en_GB.UTF-8")
        Assert.Equal("A1", Joined(Db, "select Altercode from acm"))
    End Sub
End Class
