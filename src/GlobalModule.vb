Imports System.IO
Imports System.Data.SqlClient

''' <summary>
''' The settings and the shared connection that FrmSync reads, and the program's start. The
''' settings come from ServerDetail.txt beside the exe, one value a line: server;database;...,
''' user, password, branch name, interval in minutes, L for a local HO service, its address.
''' </summary>
Public Module GlobalModule
    Public db As SqlConnection
    Public gda As New DataAccess
    Public gDbNameArray() As String
    Public gDBaseName As String = ""
    Public gBranchName As String = ""
    Public gESMCode As String = ""
    Public gAdminPanelCode As Integer
    Public gInterval As Integer
    Public gLocal As String = ""
    Public gIP As String = ""
    Public gAppName As String = ""
    Private mUser As String = ""
    Private mPassword As String = ""

    Public Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New FrmSync())
    End Sub

    ''' <summary>
    ''' Reads ServerDetail.txt on the first call only, then opens db on gDBaseName. db is built
    ''' even when it cannot be opened, since FrmSync reads its State.
    ''' </summary>
    Public Function Connect() As Boolean
        If db Is Nothing Then db = New SqlConnection
        Try
            If gDbNameArray Is Nothing Then
                Dim lLines() As String = File.ReadAllLines(Application.StartupPath & "\ServerDetail.txt")
                ReDim Preserve lLines(6)
                gDbNameArray = Split(lLines(0) & "", ";")
                gDBaseName = If(gDbNameArray.Length > 1, gDbNameArray(1), "")
                mUser = lLines(1) & ""
                mPassword = lLines(2) & ""
                gBranchName = Trim(lLines(3) & "")
                gInterval = Val(lLines(4) & "")
                gLocal = Trim(lLines(5) & "")
                gIP = Trim(lLines(6) & "")
            End If
            If db.State = ConnectionState.Open Then Return True
            db.ConnectionString = "Data Source=" & gDbNameArray(0) & ";Initial Catalog=" & gDBaseName & ";User ID=" & mUser & ";Password=" & mPassword & ";Persist Security Info=True"
            db.Open()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The ESM member code is the first line of ESMDetail.txt beside the exe; without it, "".
    ''' </summary>
    Public Sub CheckESM_Detail()
        gESMCode = ""
        If File.Exists(Application.StartupPath & "\ESMDetail.txt") Then
            gESMCode = Trim(File.ReadAllLines(Application.StartupPath & "\ESMDetail.txt").FirstOrDefault() & "")
        End If
    End Sub
End Module
