Imports System.IO

''' <summary>
''' The first-start dialog: one text box for each line of ServerDetail.txt. Save writes the file
''' beside the exe and closes.
''' </summary>
Public Class ServerDetails
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The boxes follow the line order of ServerDetail.txt, which Connect reads back by index.
    ''' </summary>
    Friend WithEvents txtServer As New TextBox
    Friend WithEvents txtUser As New TextBox
    Friend WithEvents txtPassword As New TextBox
    Friend WithEvents txtBranch As New TextBox
    Friend WithEvents txtInterval As New TextBox
    Friend WithEvents txtLocal As New TextBox
    Friend WithEvents txtIP As New TextBox
    Friend WithEvents btnSave As New Button

    Public Sub New()
        Dim lBoxes() As TextBox = {txtServer, txtUser, txtPassword, txtBranch, txtInterval, txtLocal, txtIP}
        Dim lCaptions() As String = {"Server;Databases", "User", "Password", "Branch Name", "Interval (min)", "Local (L)", "HO Address"}
        ' Rows are 28 pixels apart and each label sits 3 pixels below its box so the texts line
        ' up; for example the Password row (i = 2) puts its box at y = 68 and its label at y = 71.
        For i As Integer = 0 To lBoxes.Length - 1
            Me.Controls.Add(New Label With {.Text = lCaptions(i), .Location = New Point(12, 15 + i * 28), .Size = New Size(110, 20)})
            lBoxes(i).Location = New Point(125, 12 + i * 28)
            lBoxes(i).Size = New Size(250, 20)
            Me.Controls.Add(lBoxes(i))
        Next
        txtPassword.PasswordChar = "*"c
        btnSave.Text = "Save"
        ' The button takes the row after the last box: with seven boxes it sits at y = 208, and
        ' the client height of 50 + 196 = 246 leaves room beneath it.
        btnSave.Location = New Point(125, 12 + lBoxes.Length * 28)
        Me.Controls.Add(btnSave)
        Me.ClientSize = New Size(390, 50 + lBoxes.Length * 28)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Text = "Server Details"
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' An empty box still writes its line, so every later value keeps the index Connect
        ' expects.
        File.WriteAllLines(Application.StartupPath & "\ServerDetail.txt", {txtServer.Text, txtUser.Text, txtPassword.Text, txtBranch.Text, txtInterval.Text, txtLocal.Text, txtIP.Text})
        Me.Close()
    End Sub
End Class
