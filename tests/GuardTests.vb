Public Class GuardTests
    <Fact>
    Public Sub SyncNameOtherThanTheBranchIsLoggedAndNothingPulled()
        NewBranchDb("Guard", "OtherBranch", "WS")
        WriteStore(New With {.branchgetcompanygrp = {New With {.Code = 1, .Name = "G"}}})
        WriteSettings("Guard", "TorteNex")
        SyncOnce()
        Assert.Equal("OtherBranch TorteNex", ErrLog("Errlog_InvalidSyncName.txt"))
        Assert.Equal(0, Scalar("Guard", "select count(*) from companygroup"))
    End Sub
End Class
