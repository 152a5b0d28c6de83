''' <summary>
''' Starts the program against a branch database and checks, through its state reply and error logs,
''' how start-up handles a working connection, a missing database and empty sync details. Each test
''' writes its settings before starting the program.
''' </summary>
Public Class StartUpTests
    <Fact>
    Public Sub ConnectsShowsGreenAndStartsTheTimer()
        NewBranchDb("StartUp", "TorteNex", "WS")
        WriteSettings("StartUp", "TorteNex")
        Using p As New Program
            ' The state reply is seven values separated by pipes; a good start shows Connected in
            ' the fourth.
            Assert.Equal("True|True|False|Connected|True|True|Normal", p.Send("state"))
        End Using
        Assert.Null(ErrLog("Errlog_Connection.txt"))
        Assert.Null(ErrLog("Errlog_Internet.txt"))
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
            ' No command is sent here: the program has to close on its own within 60 seconds.
            Assert.True(p.Process.WaitForExit(60000))
        End Using
        Assert.Equal("Invalid Sync Details !!!", ErrLog("Errlog_Invalid.txt"))
    End Sub
End Class
