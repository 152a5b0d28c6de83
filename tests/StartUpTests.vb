Public Class StartUpTests
    <Fact>
    Public Sub ConnectsShowsGreenAndStartsTheTimer()
        NewBranchDb("StartUp", "TorteNex", "WS")
        WriteSettings("StartUp", "TorteNex")
        Using p As New Program
            Assert.Equal("True|True|False|Connected|True|True|Normal", p.Send("state"))
        End Using
        Assert.Null(ErrLog("Errlog_Connection.txt"))
        Assert.Null(ErrLog("Errlog_Internet.txt"))
    End Sub

    ' A second start ends itself and leaves the program already running alone.
    <Fact>
    Public Sub SecondStartEndsItselfAndLeavesTheFirstRunning()
        NewBranchDb("StartUp", "TorteNex", "WS")
        WriteSettings("StartUp", "TorteNex")
        Using first As New Program
            first.Send("state")
            Using second As New Program
                Assert.True(second.Process.WaitForExit(60000))
            End Using
            Assert.False(first.Process.HasExited)
            Assert.StartsWith("True|True|False|Connected|", first.Send("state"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingDatabaseIsLoggedAsNoConnection()
        WriteSettings("NoSuchBranchDb", "TorteNex")
        Using p As New Program
            p.Send("state")
        End Using
        Assert.Equal("Connection not done !!!", ErrLog("Errlog_Connection.txt"))
    End Sub

    <Fact>
    Public Sub NoBranchAndNoEsmCodeClosesTheProgram()
        WriteSettings("NoSuchBranchDb", "")
        Using p As New Program
            Assert.True(p.Process.WaitForExit(60000))
        End Using
        Assert.Equal("Invalid Sync Details !!!", ErrLog("Errlog_Invalid.txt"))
    End Sub
End Class
