Imports Newtonsoft.Json.Linq

''' <summary>The HO branch pull (branch TorteNex), and the rules its ten parts rest on.</summary>
Public Class HoBranchPullTests
    Private Shared ReadOnly TodayText As String = Date.Today.ToString("yyyy-MM-dd")

    ' Each pull's record layout: the routines read every number and date through JToken's
    ' conversions, which throw on a missing key.
    Private Shared ReadOnly Layouts As New Dictionary(Of String, Type) From {
        {"branchgetcompanygrp", GetType(DataMember.CompanyGrp)}, {"branchgetcompany", GetType(DataMember.Company)},
        {"branchgetsalt", GetType(DataMember.Salt)}, {"branchgetmaster", GetType(DataMember.Master)},
        {"branchgetitems", GetType(DataMember.Items)}, {"branchgetgroupmst", GetType(DataMember.GroupMst)},
        {"branchgetacm", GetType(DataMember.Acm)}, {"branchgetacmextra", GetType(DataMember.AcmExtra)},
        {"branchgetcomplist", GetType(DataMember.CompList)}, {"branchgetfifo", GetType(DataMember.FifoDet)}}

    ' The store from lenient JSON (single quotes, bare names); numbers absent from a record get 0
    ' and dates (Updated_at too) today.
    Private Shared Sub Store(ByVal json As String)
        ' Json.NET's parser accepts the single-quoted strings and bare property names the tests
        ' write.
        Dim o As JObject = JObject.Parse(json)
        For Each p As JProperty In o.Properties()
            For Each r As JObject In p.Value
                For Each f As Reflection.FieldInfo In Layouts(p.Name).GetFields()
                    ' Present fields and string fields are left alone, so absent strings stay
                    ' absent.
                    If r(f.Name) IsNot Nothing OrElse f.FieldType Is GetType(String) Then Continue For
                    r(f.Name) = New JValue(If(f.FieldType Is GetType(Date), CObj(TodayText), 0))
                Next
            Next
        Next
        WriteStore(o.ToString())
    End Sub

    ' A branch database for TorteNex (Ptype WS without ESWEBITEMSYNC) and the settings naming it.
    Private Shared Sub NewDb(ByVal db As String)
        ' TorteNex on both sides keeps the sync-name guard from stopping the run.
        NewBranchDb(db, "TorteNex", "WS")
        WriteSettings(db, "TorteNex")
    End Sub

    ' The rows of a query as text: fields joined by ",", rows by ";".
    <Fact>
    Public Sub OneRunPullsAllTenParts()
        Const db As String = "HoBranchPullJob"
        NewDb(db)
        ' A1 is the existing account the pulled record 801 updates in place; its Sman 0 and Name
        ' 'Old' are what change.
        Exec(db, "insert into acm (Code, Altercode, Slcd, BranchCode, UPC, Sman, Name) values (5, 'A1', 'SL', '', '', 0, 'Old')")
        ' T1 is the CL account that the pulled TrfAc 'T1' resolves to, local code 3.
        Exec(db, "insert into acm (Code, Altercode, Slcd, BranchCode, Panel) values (3, 'T1', 'CL', '', '@')")
        Exec(db, "insert into billost (Acno, Sman, OsAmtSync) values (5, 0, 0)")
        Exec(db, "insert into fifo (Itemc, Batch, Bqty, SYNCBqty, Scm1) values (1, 'B1', 5, 3, 0)")
        Store("{branchgetcompanygrp: [{Code: 1, Name: 'G1'}, {Code: 2, Name: 'G2'}]," &
              "branchgetcompany: [{Code: 1, Name: 'C1', Dis: 2.5, CompGroup: 1}, {Code: 2, Name: 'C2'}, {Code: 3, Name: 'C3'}]," &
              "branchgetsalt: [{Code: 1, Name: 'S1'}, {Code: 2, Name: 'S2'}]," &
              "branchgetmaster: [{Code: 701, Name: 'Sman', Altercode: 'S1', Slcd: 'SM'}, {Code: 702, Name: 'Area', Altercode: 'R1', Slcd: 'AR'}]," &
              "branchgetitems: [{Code: 1, Name: 'I1', Compcode: 1}, {Code: 2, Name: 'I2', Compcode: 2}]," &
              "branchgetgroupmst: [{Code: 1, Name: 'GM1'}, {Code: 2, Name: 'GM2', Under: 1}]," &
              "branchgetacm: [{Code: 801, Altercode: 'A1', Slcd: 'SL', Name: 'New', SmCode: 'S1', TrfAc: 'T1'}, {Code: 802, Altercode: 'A2', Slcd: 'SL', Name: 'A2'}]," &
              "branchgetacmextra: [{Code: 802, Slcd: 'SL', GSTType: 'R'}]," &
              "branchgetcomplist: [{Altercode: 'A1', CompCode: 1, Rating: 'A'}]," &
              "branchgetfifo: [{Itemc: 1, Batch: 'B1', Scm1: 2}]}")
        SyncOnce()
        Assert.Equal("1,G1;2,G2", Joined(db, "select Code, Name from companygroup order by Code", ";", ","))
        Assert.Equal("1,2.5,1;2,0,0;3,0,0", Joined(db, "select Code, Dis, CompGroup from company order by Code", ";", ","))
        Assert.Equal("1,S1;2,S2", Joined(db, "select Code, Name from salt order by Code", ";", ","))
        ' Masters get local codes 1 and 2, with the HO codes 701 and 702 kept in HOcode.
        Assert.Equal("1,S1,SM,701;2,R1,AR,702", Joined(db, "select Code, Altercode, Slcd, HOcode from master order by Code", ";", ","))
        Assert.Equal("1,I1;2,I2", Joined(db, "select Code, Name from item order by Code", ";", ","))
        Assert.Equal("1;2", Joined(db, "select Itemc from itemextra order by Itemc", ";", ","))
        Assert.Equal("1,GM1,0;2,GM2,1", Joined(db, "select Code, Name, Under from groupmst order by Code", ";", ","))
        ' A1 updated in place, its salesman now master S1 (code 1), so its Billost rows follow,
        ' and its transfer account the CL account T1; A2 new with the next local code and its
        ' acmextra row, whose GSTtype GetAcmExtra writes.
        Assert.Equal("5,A1,New,1,801,3;6,A2,A2,0,802,", Joined(db, "select Code, Altercode, Name, Sman, HOcode, TrfAc from acm where Slcd = 'SL' order by Code", ";", ","))
        ' The account's salesman change reaches billost as Sman 1, and OsAmtSync is set to -1.
        Assert.Equal("1,-1", Joined(db, "select Sman, OsAmtSync from billost", ";", ","))
        Assert.Equal("6,SL,802,R", Joined(db, "select Code, Slcd, HoCode, GSTtype from acmextra", ";", ","))
        ' Altercode A1 resolves to local account 5.
        Assert.Equal("5,1,A", Joined(db, "select Acno, Compcode, Rating from complist", ";", ","))
        ' The pulled Scm1 2 is written and SYNCBqty is emptied, so it joins as blank.
        Assert.Equal("2,", Joined(db, "select Scm1, SYNCBqty from fifo", ";", ","))
        For Each part As String In {"DtCompGrp", "DtCompany", "DtSalt", "DtMaster", "DtItem", "DtGrpMst", "DtAcm", "CompList", "DtFifo"}
            Assert.Equal(Date.Today, SyncDate(db, "LastSync" & part).Value)
        Next
        ' WriteSettings removed the folder, so any error logged during the run would have
        ' recreated it.
        Assert.False(Directory.Exists(ErrLogDir))
    End Sub

    <Fact>
    Public Sub SecondRunAsksOnlyForChangesFromToday()
        Const db As String = "HoBranchPullDate"
        NewDb(db)
        ' Code 1 changed long ago, code 2 today.
        Using p As New Program
            ' The same process runs twice, so the second run asks from the date the first one
            ' stored.
            Store("{branchgetcompanygrp: [{Code: 1, Name: 'First', Updated_at: '2017-01-01'}, {Code: 2, Name: 'First'}]}")
            p.Synchronise()
            Store("{branchgetcompanygrp: [{Code: 1, Name: 'Second', Updated_at: '2017-01-01'}, {Code: 2, Name: 'Second'}]}")
            p.Synchronise()
        End Using
        ' Code 1, dated 2017, is not asked for again and keeps First; code 2, dated today by
        ' Store, gets Second.
        Assert.Equal("1,First;2,Second", Joined(db, "select Code, Name from companygroup order by Code", ";", ","))
    End Sub

    ' A failed record keeps the stored sync date, so the next run asks for it again.
    <Fact>
    Public Sub FailingRecordRollsBackAloneIsLoggedAndKeepsTheSyncDate()
        Const db As String = "HoBranchPullFail"
        NewDb(db)
        ' Each part's first record holds a date out of SQL Server's range, so its write fails.
        Store("{branchgetacm: [{Code: 801, Altercode: 'A1', Slcd: 'SL', DLExpiry: '1700-01-01'}, {Code: 802, Altercode: 'A2', Slcd: 'SL'}]," &
              "branchgetcompany: [{Code: 1, Name: 'C1', RateDiffCNdt: '1700-01-01'}, {Code: 2, Name: 'C2'}]," &
              "branchgetmaster: [{Code: 701, Altercode: 'M1', Slcd: 'SM', LockDate: '1700-01-01'}, {Code: 702, Altercode: 'M2', Slcd: 'SM'}]," &
              "branchgetitems: [{Code: 1, Name: 'I1', Vdt: '1700-01-01'}, {Code: 2, Name: 'I2'}]}")
        SyncOnce()
        ' A1 rolled back, so A2 took local code 1, and its acmextra row followed.
        Assert.Equal("1,A2", Joined(db, "select Code, Altercode from acm", ";", ","))
        Assert.Equal("1,802", Joined(db, "select Code, HoCode from acmextra", ";", ","))
        ' The log name carries the part and the HTTP status of the pull, here 200 because the
        ' service answered.
        Assert.Contains("overflow", ErrLog("Errlog_Acm_200.txt"))
        Assert.Equal("2", Joined(db, "select Code from company"))
        Assert.Equal("M2", Joined(db, "select Altercode from master"))
        Assert.Equal("2", Joined(db, "select Code from item"))
        For Each part As String In {"DtAcm", "DtCompany", "DtMaster", "DtItem"}
            ' Each part with a failed record stores no sync date, while its good records are still
            ' written.
            Assert.Null(SyncDate(db, "LastSync" & part))
        Next
    End Sub

    ' A machine with day-first dates still asks from the stored date: 5 March, not 3 May.
    <Fact>
    Public Sub DayFirstMachineAsksFromTheStoredDate()
        Const db As String = "HoBranchPullDayFirst"
        NewDb(db)
        ' Both parts already hold 5 March; the records dated 1 April arrive only if that is read
        ' as 5 March, since 3 May would come after them.
        Exec(db, "insert into modulename (mCaption, Dt1) values ('LastSyncDtItem', '2026-03-05'), ('LastSyncDtAcm', '2026-03-05')")
        Store("{branchgetitems: [{Code: 1, Name: 'I1', Updated_at: '2026-04-01'}]," &
              "branchgetacm: [{Code: 801, Altercode: 'A1', Slcd: 'SL', Updated_at: '2026-04-01'}]}")
        SyncOnce("en_GB.UTF-8")
        Assert.Equal("I1", Joined(db, "select Name from item"))
        Assert.Equal("A1", Joined(db, "select Altercode from acm"))
    End Sub

    <Fact>
    Public Sub HttpErrorLogsTheServiceBodyAndChangesNothing()
        Const db As String = "HoBranchPullHttp"
        NewDb(db)
        WriteStore("{ broken")
        SyncOnce()
        For Each part As String In {"CompanyGrp", "Company", "Salt", "Master", "Item", "GrpMst", "Acm", "AcmExtra", "CompList", "Fifo"}
            ' Each of the ten parts logs its own file, named after the part and the status 500.
            Assert.StartsWith("Store cannot be read", ErrLog("Errlog_" & part & "_500.txt"))
        Next
        ' No modulename row means no part stored a sync date.
        Assert.Equal(0, Scalar(db, "select count(*) from modulename"))
    End Sub

    <Fact>
    Public Sub ExistingRowsAreUpdatedInPlaceAndNewOnesTakeTheNextCode()
        Const db As String = "HoBranchPullKeys"
        NewDb(db)
        Exec(db, "insert into master (Code, Altercode, Slcd, Name) values (7, 'M1', 'SM', 'Old')")
        Exec(db, "insert into item (Code, Name, Srate, Mrp) values (2, 'Old', 10, 0)")
        ' Masters match on Altercode and Slcd; items on Code, where rates are filled only when 0.
        Store("{branchgetmaster: [{Code: 901, Altercode: 'M1', Slcd: 'SM', Name: 'New'}, {Code: 902, Altercode: 'M2', Slcd: 'SM', Name: 'M2'}," &
              "{Code: 903, Altercode: 'M1', Slcd: 'AR', Name: 'Area'}]," &
              "branchgetitems: [{Code: 2, Name: 'New', Srate: 20, Mrp: 30}]}")
        SyncOnce()
        ' M1/SM matches and keeps code 7; M2 takes the next code 8; M1/AR differs in Slcd, so it
        ' is new as 9.
        Assert.Equal("7,M1,SM,New,901;8,M2,SM,M2,902;9,M1,AR,Area,903", Joined(db, "select Code, Altercode, Slcd, Name, HOcode from master order by Code", ";", ","))
        ' Name is replaced; Srate 10 is kept because it is not 0, while Mrp 0 is filled with 30.
        Assert.Equal("2,New,10,30", Joined(db, "select Code, Name, Srate, Mrp from item", ";", ","))
        Assert.Equal(0, Scalar(db, "select count(*) from itemextra"))
    End Sub

    <Fact>
    Public Sub CompListKeepsOneRowPerAccountAndCompany()
        Const db As String = "HoBranchPullCompList"
        NewDb(db)
        Exec(db, "insert into acm (Code, Altercode, Slcd) values (5, 'A1', 'SL')")
        Exec(db, "insert into complist (Acno, Compcode, Rating) values (5, 1, 'Old')")
        ' Account 5 with company 1 already has a row, and company 2 does not.
        Store("{branchgetcomplist: [{Altercode: 'A1', CompCode: 1, Rating: 'X'}, {Altercode: 'A1', CompCode: 2, Rating: 'Y'}]}")
        SyncOnce()
        ' The existing pair is updated to X rather than duplicated, and the new pair is added.
        Assert.Equal("5,1,X;5,2,Y", Joined(db, "select Acno, Compcode, Rating from complist order by Compcode", ";", ","))
    End Sub
End Class
