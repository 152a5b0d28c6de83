''' <summary>
''' Checks two guards. When control's SyncNameHO differs from the settings' branch, the run logs
''' both names and pulls nothing. ProgramStop shows its message with the red label, the green one
''' hidden, and the timer disabled.
''' </summary>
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

    <Fact>
    Public Sub ProgramStopShowsTheMessageInRedAndStopsTheTimer()
        NewBranchDb("Guard", "TorteNex", "WS")
        WriteSettings("Guard", "TorteNex")
        Using p As New Program
            Assert.StartsWith("True|False|True|HO not reachable|False|", p.Send("stop HO not reachable"))
        End Using
    End Sub
End Class
