Imports System.Reflection

''' <summary>
''' The program as the tests run it: its own Sub Main in a process of its own (so the exe's
''' folder holds the settings files and ErrLog, and the FormClosing kill ends only this
''' process), with one line a command on standard input, answered by one line of the form's
''' state on standard output.
''' </summary>
Public Module Launcher
    Private mLoaded As New ManualResetEvent(False)

    Public Sub Main()
        ' The message loop goes idle only once FrmSync's Load has run (or between dialogs).
        AddHandler Application.Idle, Sub()
                                         If Application.OpenForms.OfType(Of FrmSync)().Any() AndAlso Not Application.OpenForms.OfType(Of ServerDetails)().Any() Then mLoaded.Set()
                                     End Sub
        Dim t As New Thread(AddressOf Commands)
        t.IsBackground = True
        t.Start()
        GlobalModule.Main()
    End Sub

    Private Sub Commands()
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Exit Do
            Dim parts() As String = line.Split(New Char() {" "c}, 2)
            Dim arg As String = If(parts.Length > 1, parts(1), "")
            Try
                If parts(0) = "settings" Then
                    Dim dialog As Form = WaitForm("ServerDetails")
                    Dim values() As String = arg.Split("|"c)
                    Dim boxes() As String = {"txtServer", "txtUser", "txtPassword", "txtBranch", "txtInterval", "txtLocal", "txtIP"}
                    dialog.Invoke(Sub()
                                      For i As Integer = 0 To boxes.Length - 1
                                          Member(dialog, boxes(i)).Text = values(i)
                                      Next
                                      Member(dialog, "btnSave").PerformClick()
                                  End Sub)
                    Console.WriteLine("saved")
                    Continue Do
                End If
                Dim form As FrmSync = WaitForm("FrmSync")
                Select Case parts(0)
                    Case "sync"
                        Dim worker As ComponentModel.BackgroundWorker = Member(form, "BackgroundWorker1")
                        Click(form, "btnSync")
                        Do While worker.IsBusy
                            Thread.Sleep(100)
                        Loop
                    Case "click"
                        Click(form, arg)
                    Case "trayopen"
                        ' A double-click on the tray icon raises both of NotifyIcon's double-click events.
                        Dim icon As NotifyIcon = Member(form, "NotifyIconAPI")
                        form.Invoke(Sub()
                                        For Each raise As String In {"OnDoubleClick", "OnMouseDoubleClick"}
                                            GetType(NotifyIcon).GetMethod(raise, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(icon, {New MouseEventArgs(MouseButtons.Left, 2, 0, 0, 0)})
                                        Next
                                    End Sub)
                    Case "trayclose"
                        form.Invoke(Sub() Member(form, "NotifyIconAPI").ContextMenu.MenuItems(0).PerformClick())
                    Case "stop"
                        form.ProgramStop(arg)
                End Select
                ' Window state changes come back from the X server a little later.
                Thread.Sleep(1000)
                form.Invoke(Sub() Application.DoEvents())
                form.Invoke(Sub() Console.WriteLine(String.Join("|", OnScreen(form), Member(form, "lblGreen").Visible, Member(form, "lblRed").Visible, Member(form, "Label2").Text, Member(form, "TimerAPI").Enabled, Member(form, "NotifyIconAPI").Visible, form.WindowState)))
            Catch ex As Exception
                Console.WriteLine("error " & ex.Message)
            End Try
        Loop
    End Sub

    ''' <summary>The open form of that name, once its Load has run.</summary>
    Private Function WaitForm(ByVal name As String) As Form
        If name = "FrmSync" Then mLoaded.WaitOne()
        Do
            Dim form As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = name)
            If form IsNot Nothing AndAlso form.IsHandleCreated Then
                form.Invoke(Sub() Application.DoEvents())
                Return form
            End If
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>
    ''' Whether the X server shows the form. Mono's Form.Visible can stay False for a form that is
    ''' up: Show() on a minimized form raises Resize at once, FrmSync_Resize hides the form, and
    ''' WindowState = Normal then maps the window without setting Visible again.
    ''' </summary>
    Private Function OnScreen(ByVal form As Form) As Boolean
        Dim info As New ProcessStartInfo("xwininfo", "-id " & form.Handle.ToInt64())
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        Return Process.Start(info).StandardOutput.ReadToEnd().Contains("IsViewable")
    End Function

    ''' <summary>A click on the button, as the mouse gives it, whether or not the form is shown.</summary>
    Private Sub Click(ByVal form As Form, ByVal button As String)
        form.Invoke(Sub() GetType(Button).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Member(form, button), {EventArgs.Empty}))
    End Sub

    Public Function Member(ByVal target As Object, ByVal name As String) As Object
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Return target.GetType().GetProperty(name, flags).GetValue(target)
    End Function
End Module
