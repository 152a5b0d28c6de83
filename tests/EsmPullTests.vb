Imports Newtonsoft.Json.Linq

' ESM member pull: ESMDetail.txt's code matched against ModuleName ESMEMBER,
' control.AdminPanelCode above 10, then accounts, extras, groups, users, security and levels.
Public Class EsmPullTests
    ''' <summary>
    ''' Fields sent as empty strings in every account record, so only the four fields Acm sets carry
    ''' values.
    ''' </summary>
    Private Const AcmBlanks As String = "TrimName GroupCode Type Status Address Address1 Address2 Telephone Telephone1 Email Add_Tsr DLNO DLNO1 LSTNO TIN Aday Bday Wr DisOnexcise Bank Branch ContactPerson1 ContactPerson2 Contact1Mobile Contact2Mobile PAN CrLimit Schemetype Flag TaxRetInv VatOnBrExp ScmDec DisAfterHScm VisitDays BeRateOn Stocktrf SalePur InvFormat ScmAfterDis SaleBrExpMsg MaxLimitOn Dori Wrtype Lorc Dis Discharge SRRepl AbrvName IFSC StateCode UserId TrfAc OneMgCode"
    Private Const UserBlanks As String = "Pwd Wr DRights MRights DefCashBook Ref ProgLockTime MachineName Status PaymentType LockAplTrade Code UnlockTill Department PwdDt PwdExpDays BranchCode FullName Add1 Add2 Add3 Mobile1 Mobile2 Email JoiningDt LeftDt"

    ''' <summary>A store record: the blank fields as "", then the given name/value pairs.</summary>
    Private Shared Function Rec(ByVal blanks As String, ParamArray pairs() As Object) As JObject
        Dim o As New JObject
        For Each f As String In blanks.Split(" "c)
            o(f) = ""
        Next
        ' Arguments are read in pairs, name then value; a later pair overwrites an earlier or
        ' blank field of the same name, and an odd count runs past the end of pairs.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            o(CStr(pairs(i))) = JToken.FromObject(pairs(i + 1))
        Next
        Return o
    End Function

    Private Shared Function Acm(ByVal code As Integer, ByVal alter As String, ByVal slcd As String, ByVal name As String) As JObject
        Return Rec(AcmBlanks, "Code", code, "Altercode", alter, "Slcd", slcd, "Name", name)
    End Function

    ''' <summary>A branch db with AdminPanelCode 11 and ModuleName ESMEMBER = member.</summary>
    Private Shared Sub NewEsmDb(ByVal dbName As String, ByVal syncName As String, ByVal member As String)
        NewBranchDb(dbName, syncName, "WS", adminPanelCode:=11)
        ' The member code stored here is compared with the esmCode given to WriteSettings; the job
        ' test stores esm1 against ESM1 and still pulls, so the match ignores case.
        Exec(dbName, "insert into modulename (mCaption, mValue) values ('ESMEMBER', @p0)", member)
    End Sub

    <Fact>
    Public Sub PullsAccountsExtrasGroupsUsersSecurityAndLevels()
        NewEsmDb("EsmPullJob", "EsmShop", "esm1")
        ' Three accounts, extras for two of them, and a security level S3 for user GONE, who is
        ' not among the users sent.
        WriteStore(New With {
            .ESM_getacm = {Acm(501, "A1", "SL", "One"), Acm(502, "A2", "SL", "Two"), Acm(503, "A3", "SL", "Three")},
            .ESM_getacmextra = {Rec("AppDt GSTType", "Code", 501, "Slcd", "SL", "Aadhar", "X1"), Rec("AppDt GSTType", "Code", 503, "Slcd", "SL", "Aadhar", "X3")},
            .ESM_getgroupmst = {New With {.Code = 7, .Name = "Debtors", .TrimName = "", .Under = 2}},
            .ESM_getusers = {Rec(UserBlanks, "UserName", "ANN"), Rec(UserBlanks, "UserName", "BOB")},
            .ESM_getsecurity = {New With {.Code = "S1", .Group = "G", .SubGroup = "", .Desc = "Sales"}, New With {.Code = "S2", .Group = "G", .SubGroup = "", .Desc = "Buys"}},
            .ESM_getsecuritylevel = {New With {.Code = "S1", .UserName = "ANN", .Days = "", .Status = ""}, New With {.Code = "S2", .UserName = "BOB", .Days = "", .Status = ""}, New With {.Code = "S3", .UserName = "GONE", .Days = "", .Status = ""}}})
        WriteSettings("EsmPullJob", "EsmShop", esmCode:="ESM1")
        SyncOnce()
        ' Local codes start at 1001 in the order sent, whatever the central codes 501 to 503.
        Assert.Equal("1001/A1/One,1002/A2/Two,1003/A3/Three", Joined("EsmPullJob", "select Code, Altercode, Name from acm order by Code", ",", "/"))
        ' Extras are tied through the central code; account 502, sent no extra, still has an
        ' acmextra row with no Aadhar.
        Assert.Equal("1001/501/X1,1002/502/,1003/503/X3", Joined("EsmPullJob", "select Code, CentralCode, isnull(Aadhar,'') from acmextra order by Code", ",", "/"))
        Assert.Equal("7/Debtors/2", Joined("EsmPullJob", "select Code, Name, Under from groupmst", ",", "/"))
        Assert.Equal("ANN,BOB", Joined("EsmPullJob", "select UserName from users order by UserName", ",", "/"))
        Assert.Equal("S1/Sales,S2/Buys", Joined("EsmPullJob", "select Code, [Desc] from security order by Code", ",", "/"))
        ' S3, for user GONE who was not pulled, is not stored.
        Assert.Equal("S1/ANN,S2/BOB", Joined("EsmPullJob", "select Code, UserName from securitylevel order by Code", ",", "/"))
        ' Passes when the error-log folder is missing or holds no file.
        Assert.False(Directory.Exists(ErrLogDir) AndAlso Directory.GetFiles(ErrLogDir).Any(), "ErrLog not empty")
    End Sub

    <Fact>
    Public Sub OtherMemberCodeIsLoggedAndTheBranchPullStillRuns()
        ' Database member ESM2 against settings code ESM1, so the ESM pull is refused.
        NewEsmDb("EsmPullMismatch", "TorteNex", "ESM2")
        WriteStore(New With {.ESM_getacm = {Acm(501, "A1", "SL", "One")},
                             .branchgetcompanygrp = {New With {.Code = 5, .Name = "CG", .Updated_at = "2024-01-01"}}})
        WriteSettings("EsmPullMismatch", "TorteNex", esmCode:="ESM1")
        SyncOnce()
        ' The log gives the database's code, then the settings' code.
        Assert.Equal("ESM2 ESM1", ErrLog("Errlog_InvalidESMName.txt"))
        Assert.Equal(0, Scalar("EsmPullMismatch", "select count(*) from acm"))
        ' The company group is still pulled after the ESM refusal.
        Assert.Equal("5/CG", Joined("EsmPullMismatch", "select Code, Name from companygroup", ",", "/"))
    End Sub

    <Fact>
    Public Sub NewCodesStartAt1001AndAnAccountOfTheSameAltercodeAndSlcdIsUpdated()
        NewEsmDb("EsmPullRules", "EsmShop", "ESM1")
        ' Local account 57 holds Altercode A1 under Slcd SL.
        Exec("EsmPullRules", "insert into acm (Code, Altercode, Slcd, Name) values (57, 'A1', 'SL', 'Old')")
        WriteStore(New With {.ESM_getacm = {Acm(501, "A1", "SL", "New"), Acm(502, "A1", "CL", "Cl")}})
        WriteSettings("EsmPullRules", "EsmShop", esmCode:="ESM1")
        SyncOnce()
        ' The SL record updates account 57 in place and keeps its code; A1 under CL is another
        ' account and takes the first new code, 1001.
        Assert.Equal("57/SL/New,1001/CL/Cl", Joined("EsmPullRules", "select Code, Slcd, Name from acm order by Code", ",", "/"))
    End Sub
End Class
