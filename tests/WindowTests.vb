''' <summary>Runs on a display with a window manager (tests/run.sh): Mono minimizes only through one.</summary>
Public Class WindowTests
    <Fact>
    Public Sub ActivationHidesTheFormToTheTrayExitAndTrayCloseEndTheProgram()
        NewBranchDb("Window", "TorteNex", "WS")
        WriteSettings("Window", "TorteNex")
        Using p As New Program
            ' Right after start the form is already hidden, so the first value is False and the
            ' last is Minimized.
            Assert.Matches("^False\|.*\|True\|Minimized$", p.Send("state"))
            ' Closing through the form's button must end the process within 30 seconds.
            p.Process.StandardInput.WriteLine("click btnClose")
            Assert.True(p.Process.WaitForExit(30000))
        End Using
        ' A fresh program checks that closing from the tray icon also ends it.
        Using p As New Program
            p.Process.StandardInput.WriteLine("trayclose")
            Assert.True(p.Process.WaitForExit(30000))
        End Using
    End Sub

    <Fact>
    Public Sub TrayDoubleClickBringsTheFormBackAndClickToMinimizeHidesItAgain()
        NewBranchDb("Window", "TorteNex", "WS")
        WriteSettings("Window", "TorteNex")
        Using p As New Program
            Assert.Matches("^False\|.*\|True\|Minimized$", p.Send("state"))
            ' Opening from the tray shows the form again in the Normal state.
            Assert.Matches("^True\|.*\|False\|Normal$", p.Send("trayopen"))
            Assert.Matches("^False\|.*\|True\|Minimized$", p.Send("click btnMinimize"))
        End Using
    End Sub
End Class
