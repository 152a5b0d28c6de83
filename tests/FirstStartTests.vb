''' <summary>
''' Starts the program without ServerDetail.txt, fills the settings dialog through Launcher, and
''' checks that its seven fields are saved one per line and that the program then tries to connect,
''' shown by Errlog_Connection.txt appearing.
''' </summary>
Public Class FirstStartTests
    <Fact>
    Public Sub DialogWritesServerDetailThenTheProgramConnects()
        ' With no settings file the program opens the ServerDetails dialog first, which is what
        ' the settings command waits for.
        File.Delete(Path.Combine(AppDir, "ServerDetail.txt"))
        If Directory.Exists(ErrLogDir) Then Directory.Delete(ErrLogDir, True)
        Using p As New Program
            Assert.Equal("saved", p.Send("settings 127.0.0.1,14339;NoSuchDb|sa|x|TorteNex|60|L|127.0.0.1:8443"))
            WaitFor(Function() ErrLog("Errlog_Connection.txt") IsNot Nothing, 60)
        End Using
        Assert.Equal({"127.0.0.1,14339;NoSuchDb", "sa", "x", "TorteNex", "60", "L", "127.0.0.1:8443"}, File.ReadAllLines(Path.Combine(AppDir, "ServerDetail.txt")))
    End Sub
End Class
