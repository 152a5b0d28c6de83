Imports System
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Net.NetworkInformation
Imports System.IO
Imports System.Data.SqlClient
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Drawing

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class FrmSync
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmSync))
        Me.btnSync = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnMinimize = New System.Windows.Forms.Button()
        Me.NotifyIconAPI = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.TimerAPI = New System.Windows.Forms.Timer(Me.components)
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.lblGreen = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblRed = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'btnSync
        '
        Me.btnSync.BackColor = System.Drawing.Color.FromArgb(CType(CType(202, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btnSync.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnSync.Font = New System.Drawing.Font("Segoe Print", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnSync.ForeColor = System.Drawing.Color.Black
        Me.btnSync.Location = New System.Drawing.Point(124, 65)
        Me.btnSync.Name = "btnSync"
        Me.btnSync.Size = New System.Drawing.Size(258, 52)
        Me.btnSync.TabIndex = 28
        Me.btnSync.Text = "Synchronise"
        Me.btnSync.UseVisualStyleBackColor = False
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.Color.FromArgb(CType(CType(202, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Font = New System.Drawing.Font("Segoe Print", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnClose.ForeColor = System.Drawing.Color.Black
        Me.btnClose.Location = New System.Drawing.Point(124, 115)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(258, 52)
        Me.btnClose.TabIndex = 26
        Me.btnClose.Text = "Exit"
        Me.btnClose.UseVisualStyleBackColor = False
        '
        'btnMinimize
        '
        Me.btnMinimize.BackColor = System.Drawing.Color.FromArgb(CType(CType(202, Byte), Integer), CType(CType(227, Byte), Integer), CType(CType(230, Byte), Integer))
        Me.btnMinimize.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnMinimize.Font = New System.Drawing.Font("Segoe Print", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnMinimize.ForeColor = System.Drawing.Color.Black
        Me.btnMinimize.Location = New System.Drawing.Point(124, 15)
        Me.btnMinimize.Name = "btnMinimize"
        Me.btnMinimize.Size = New System.Drawing.Size(258, 52)
        Me.btnMinimize.TabIndex = 27
        Me.btnMinimize.Text = "Click To Minimize"
        Me.btnMinimize.UseVisualStyleBackColor = False
        '
        'NotifyIconAPI
        '
        Me.NotifyIconAPI.Icon = CType(resources.GetObject("NotifyIconAPI.Icon"), System.Drawing.Icon)
        Me.NotifyIconAPI.Text = "Branch Sync From HO"
        Me.NotifyIconAPI.Visible = True
        '
        'ProgressBar1
        '
        Me.ProgressBar1.BackColor = System.Drawing.Color.Snow
        Me.ProgressBar1.ForeColor = System.Drawing.Color.Teal
        Me.ProgressBar1.Location = New System.Drawing.Point(0, 215)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(514, 15)
        Me.ProgressBar1.Step = 15
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 29
        Me.ProgressBar1.Visible = False
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        Me.BackgroundWorker1.WorkerSupportsCancellation = True
        '
        'lblGreen
        '
        Me.lblGreen.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblGreen.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.lblGreen.Location = New System.Drawing.Point(12, 189)
        Me.lblGreen.Name = "lblGreen"
        Me.lblGreen.Size = New System.Drawing.Size(24, 13)
        Me.lblGreen.TabIndex = 32
        Me.lblGreen.Text = "Label3"
        Me.lblGreen.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(38, 187)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(51, 15)
        Me.Label2.TabIndex = 31
        Me.Label2.Text = "Label2"
        '
        'lblRed
        '
        Me.lblRed.BackColor = System.Drawing.Color.Red
        Me.lblRed.ForeColor = System.Drawing.Color.Red
        Me.lblRed.Location = New System.Drawing.Point(10, 189)
        Me.lblRed.Name = "lblRed"
        Me.lblRed.Size = New System.Drawing.Size(24, 13)
        Me.lblRed.TabIndex = 30
        Me.lblRed.Text = "Label1"
        Me.lblRed.Visible = False
        '
        'FrmSync
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(97, Byte), Integer), CType(CType(171, Byte), Integer), CType(CType(173, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(514, 230)
        Me.Controls.Add(Me.btnSync)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnMinimize)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.lblGreen)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblRed)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FrmSync"
        Me.Text = "Branch Sync From HO"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnSync As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnMinimize As System.Windows.Forms.Button
    Friend WithEvents NotifyIconAPI As System.Windows.Forms.NotifyIcon
    ''' <summary>
    ''' Its interval is not set here; Load sets it to 5000 ms and starts it only after every startup
    ''' check has passed.
    ''' </summary>
    Friend WithEvents TimerAPI As System.Windows.Forms.Timer
    Friend WithEvents ProgressBar1 As System.Windows.Forms.ProgressBar
    ''' <summary>
    ''' Set to report progress and accept cancellation. TimerAPI_Tick starts it and ProgramStop
    ''' cancels it.
    ''' </summary>
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' lblGreen and lblRed sit almost on top of each other (x 12 and x 10). Switch shows only one
    ''' of them at a time, so together they work as a single status light.
    ''' </summary>
    Friend WithEvents lblGreen As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblRed As System.Windows.Forms.Label

#Region "Variable"

    Private mInterval As Integer
    Private mStrsql As String
    Private mStrResponse As String
    ''' <summary>
    ''' The status code that CheckStatusErr reads to decide whether a request failed.
    ''' </summary>
    Private mStatusCode As Int32
    Private mResError As Boolean
    ''' <summary>
    ''' ProgramStop sets this to True before doing anything else, on whichever thread calls it.
    ''' </summary>
    Private mError As Boolean

    ''' <summary>
    ''' The base service URL, chosen in Load. Every endpoint field below is this base followed by an
    ''' operation name.
    ''' </summary>
    Private murl As String
    Private mUrlBranchGetItem As String
    Private mUrlBranchGetCompany As String
    Private mUrlBranchGetAcm As String
    Private mUrlBranchGetMaster As String
    Private mUrlBranchGetSalt As String
    Private mUrlBranchGetCompanyGrp As String
    Private mUrlBranchGetGroupMst As String
    Private mUrlBranchGetAcmExtra As String
    Private mUrlBranchGetFifo As String
    Private mUrlBranchCompList As String

    Private mUrlDSGetItems As String
    Private mUrlDSGetCompany As String
    Private mUrlDSGetMaster As String
    Private mUrlDsGetPartyRates As String

    Private mUrlWSGetItems As String
    Private mUrlWSGetCompany As String
    Private mUrlWSGetMaster As String
    Private mUrlWSGetSalt As String
    Private mUrlWSGetCompanyGrp As String
    Private mUrlWSGetBalanceSheet As String
    Private mUrlWSGetSl_Gl As String
    Private mUrlWSGetAcmEx As String

    Private mUrlSTNDRecon As String
    Private mUrlloi As String
    Private mUrlCreateunit As String
    Private mUrlUploadInternalIO As String
    Private mUrlDwldInternalIO As String
    Private mUrlDeleteInternalIO As String

    ''' <summary>
    ''' The ESM endpoints start as empty strings and stay empty until Load builds them from mUrlEsm.
    ''' </summary>
    Private mUrlEsm As String = ""
    Private mUrlESMGetAcmExtra As String = ""
    Private mUrlESMGetAcm As String = ""
    Private mUrlESMGetGroupMst As String = ""
    Private mUrlESMGetUsers As String = ""
    Private mUrlESMGetSecurity As String = ""
    Private mUrlESMGetSecurityLevel As String = ""

    Private mBranchcode As String = String.Empty
    Private mjobj As JObject
    Private mjArr As JArray
    Private mjToken As JToken

    Private mLastAcmSyncDt As DateTime

    Private mLastESMAcmSyncDt As DateTime
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Buttons and Minimize"
    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnMinimize_Click(sender As System.Object, e As System.EventArgs) Handles btnMinimize.Click
        Me.WindowState = FormWindowState.Minimized
    End Sub
#End Region

#Region "Show Form to normal state"

    Private Sub NotifyIconAPI_DoubleClick(sender As Object, e As EventArgs) Handles NotifyIconAPI.DoubleClick
        Me.Show()
        Me.BringToFront()
    End Sub
    Private Sub NotifyIconAPI_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIconAPI.MouseDoubleClick
        Me.Show()
        Me.WindowState = FormWindowState.Normal
        Me.BringToFront()
    End Sub

#End Region

#Region "Check Internet Connectivity"

    ''' <summary>
    ''' Any exception from the HTTP read, such as DNS failure, a refused connection or a timeout,
    ''' falls through to the ping test. A successful open returns True without reading any data.
    ''' </summary>
    Public Function CheckForInternetConnection() As Boolean
        Try
            Using client As New System.Net.WebClient()
                Using stream As System.IO.Stream = client.OpenRead("http://www.google.com")
                    Return True
                End Using
            End Using
        Catch
            Return CheckInternetPing()
        End Try
    End Function

    ''' <summary>
    ''' Sends one ping with a 32-byte buffer and a 1000 ms timeout. Only IPStatus.Success counts as
    ''' connected, and any exception (for example a name that cannot be resolved) returns False.
    ''' </summary>
    Public Function CheckInternetPing() As Boolean

        Try
            Dim gw As New Ping
            Dim data As String = "google.com"
            Dim buffer As Byte() = New Byte(31) {}
            Dim timeout As Integer = 1000
            Dim options As New PingOptions
            Dim reply As PingReply = gw.Send(data, timeout, buffer, options)
            Return (reply.Status = IPStatus.Success)
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Form Events"
    ''' <summary>
    ''' Runs only once. The first activation minimizes the form to the tray and then detaches this
    ''' handler, so later activations leave the window state alone.
    ''' </summary>
    Private Sub FrmSync_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Me.WindowState = FormWindowState.Minimized
        RemoveHandler Me.Activated, AddressOf FrmSync_Activated
        FrmSync_Resize(sender, e)
    End Sub
    ''' <summary>
    ''' Closes the shared db connection only if it is open, and asks the worker to cancel before it
    ''' is disposed.
    ''' </summary>
    Private Sub FrmSync_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If db.State = ConnectionState.Open Then db.Close()
        BackgroundWorker1.CancelAsync()
        BackgroundWorker1.Dispose()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closing the form ends the whole process at once. The duplicate-instance check in Load and
    ''' the Exit button both rely on this, so they terminate the program instead of just hiding the
    ''' window.
    ''' </summary>
    Private Sub FrmSync_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            Process.GetCurrentProcess().Kill()
        Catch ex As Exception
        End Try
    End Sub
    Public Shared Function ValidateRemoteCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Return True
    End Function
    Private Sub FrmSync_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf ValidateRemoteCertificate)
        Dim ctmMenu As New ContextMenu()
        Dim mnuClose As New MenuItem("Close")
        AddHandler mnuClose.Click, AddressOf btnClose_Click
        ctmMenu.MenuItems.Add(mnuClose)
        NotifyIconAPI.ContextMenu = ctmMenu

        Try
            ' The process name is used both as the window title and as the key for finding other
            ' running copies. If more than one process has this name, this copy closes itself,
            ' which ends it through FormClosing.
            gAppName = Process.GetCurrentProcess().ProcessName
            Me.Text = gAppName
            Dim p() As Process = Process.GetProcessesByName(gAppName)
            If p.Length > 1 Then Me.Close()
        Catch ex As Exception
        End Try

        ' The ServerDetails dialog keeps reopening until ServerDetail.txt exists in the startup
        ' folder. Startup cannot continue without that file.
        If Not File.Exists(Application.StartupPath & "\ServerDetail.txt") Then
            Do
                ServerDetails.ShowDialog()
            Loop While Not File.Exists(Application.StartupPath & "\ServerDetail.txt")
        End If

        If Connect() Then
            CheckESM_Detail()
            ' gInterval is in minutes and is turned into milliseconds here, so 5 becomes 5 * 60000
            ' = 300000.
            mInterval = gInterval * 60000
        Else
            CreateTextFile("Errlog_Connection.txt", "Connection not done !!!")
        End If
        ' This check runs even when Connect failed. If both the branch name and the ESM code are
        ' empty, the program logs the problem and exits.
        If gBranchName = "" And gESMCode = "" Then
            CreateTextFile("Errlog_Invalid.txt", "Invalid Sync Details !!!")
            btnClose_Click(Nothing, Nothing)
            Exit Sub
        End If

        ' With no connectivity, Load returns before the timer starts, so no sync ever runs in this
        ' session.
        If Not CheckForInternetConnection() Then
            CreateTextFile("Errlog_Internet.txt", "No Internet Connectivity !!! Try later !")
            Exit Sub
        End If

        ' A custom host is used only when gLocal is "L" and gIP is not empty. Otherwise both
        ' services use the fixed host.
        If gLocal = "L" And gIP <> "" Then
            murl = "https://" & gIP & "/V1OnlineSyncService/V1OnlineSyncService.svc/"
            mUrlEsm = "https://" & gIP & "/ESMSyncService/V1OnlineSyncService.svc/"
        Else
            murl = "https://203.0.113.10/V1OnlineSyncService/V1OnlineSyncService.svc/"
            mUrlEsm = "https://203.0.113.10/ESMSyncService/V1OnlineSyncService.svc/"
        End If

        ' Every endpoint is the base URL plus an operation name. The base ends in a slash, so murl
        ' & "branchgetitems" gives ".../V1OnlineSyncService.svc/branchgetitems".
        mUrlBranchGetItem = murl & "branchgetitems"

        mUrlBranchGetCompany = murl & "branchgetcompany"

        mUrlBranchGetAcm = murl & "branchgetacm"

        mUrlBranchGetMaster = murl & "branchgetmaster"

        mUrlBranchGetSalt = murl & "branchgetsalt"

        mUrlBranchGetCompanyGrp = murl & "branchgetcompanygrp"

        mUrlBranchGetGroupMst = murl & "branchgetgroupmst"

        mUrlBranchGetAcmExtra = murl & "branchgetacmextra"

        mUrlBranchGetFifo = murl & "branchgetfifo"

        mUrlBranchCompList = murl & "branchgetcomplist"

        mUrlDSGetItems = murl & "DS_getitems"

        mUrlDSGetCompany = murl & "DS_getcompany"

        mUrlDSGetMaster = murl & "DS_getmaster"

        mUrlDsGetPartyRates = murl & "DS_getpartyrates"

        mUrlWSGetItems = murl & "WS_getitems"

        mUrlWSGetCompany = murl & "WS_getcompany"

        mUrlWSGetMaster = murl & "WS_getmaster"

        mUrlWSGetSalt = murl & "WS_getsalt"

        mUrlWSGetCompanyGrp = murl & "WS_getcompgroup"

        mUrlWSGetBalanceSheet = murl & "WS_getbalancesheet"

        mUrlWSGetSl_Gl = murl & "WS_getsl_gl"

        mUrlWSGetAcmEx = murl & "WS_getacmextra"

        mUrlSTNDRecon = murl & "createstndrecon"

        mUrlloi = murl & "createloi"

        mUrlCreateunit = murl & "createunitmaster"

        mUrlUploadInternalIO = murl & "uploadinternalIO"

        mUrlDwldInternalIO = murl & "downloadinternalIO"

        mUrlDeleteInternalIO = murl & "deleteinternalIO"

        ' The ESM endpoints are built on mUrlEsm, a separate service path, not on murl.
        mUrlESMGetAcm = mUrlEsm & "ESM_getacm"

        mUrlESMGetAcmExtra = mUrlEsm & "ESM_getacmextra"

        mUrlESMGetGroupMst = mUrlEsm & "ESM_getgroupmst"

        mUrlESMGetUsers = mUrlEsm & "ESM_getusers"

        mUrlESMGetSecurity = mUrlEsm & "ESM_getsecurity"

        mUrlESMGetSecurityLevel = mUrlEsm & "ESM_getsecuritylevel"

        ' By this point every startup check has passed, so the status light turns green and
        ' polling begins every 5000 ms.
        Switch(True)
        ShowNotify("Connection Established for Synchronization ! ")
        TimerAPI.Interval = 5000
        TimerAPI.Start()
        Control.CheckForIllegalCrossThreadCalls = False


    End Sub
    ''' <summary>
    ''' Minimizing hides the window and leaves only the tray icon with a balloon message. Any other
    ''' state hides the tray icon, and ShowNotify makes it visible again the next time it is called.
    ''' </summary>
    Private Sub FrmSync_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            ShowNotify(gAppName & " Minimized")
            Me.Hide()
        Else
            NotifyIconAPI.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Makes the tray icon visible before showing the balloon, since the balloon needs a visible
    ''' icon. The balloon timeout asked for is 25000 ms.
    ''' </summary>
    Public Sub ShowNotify(ByVal Msg As String)
        NotifyIconAPI.Visible = True
        NotifyIconAPI.BalloonTipTitle = gAppName
        NotifyIconAPI.BalloonTipText = Msg
        NotifyIconAPI.Text = gAppName
        NotifyIconAPI.ShowBalloonTip(25000)
    End Sub
#End Region

#Region "Sync Timer"
    ''' <summary>
    ''' The IsBusy check stops runs from overlapping. If a sync takes longer than 5 seconds, the
    ''' ticks that arrive while it is running are skipped, not queued.
    ''' </summary>
    Private Sub TimerAPI_Tick(sender As Object, e As EventArgs) Handles TimerAPI.Tick
        If BackgroundWorker1.IsBusy <> True Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

#End Region

#Region "Program Stops"

    ''' <summary>
    ''' When called from a worker thread, it re-invokes itself on the UI thread through Invoke,
    ''' which waits for that call to finish. The UI work below then runs only on the form's thread.
    ''' </summary>
    Public Sub ProgramStop(Optional ByVal lMessage As String = "")
        mError = True
        If Me.InvokeRequired Then
            Dim d As New ProgramStopDel(AddressOf ProgramStop)
            Me.Invoke(d, New Object() {lMessage})
            Exit Sub
        End If
        ' Restores the window and shows the red light with the message, then stops the timer so no
        ' new runs start. The progress bar is reset and hidden.
        Me.WindowState = FormWindowState.Normal

        Switch(False, lMessage)
        TimerAPI.Stop()

        BackgroundWorker1.CancelAsync()
        BackgroundWorker1.Dispose()
        ProgressBar1.Value = 0
        ProgressBar1.Visible = False
        Me.Show()
        Me.BringToFront()

    End Sub

#End Region

#Region "Switch LED"

    ''' <summary>
    ''' Each label check hands the call to the UI thread with the same arguments. All three labels
    ''' belong to the form's thread, so in practice the first check does the marshalling.
    ''' </summary>
    Protected Sub Switch(ByVal bool As Boolean, Optional ByVal lMessage As String = "")
        If Me.lblGreen.InvokeRequired Then
            Dim d As New SwitchDelegate(AddressOf Switch)
            Me.lblGreen.Invoke(d, New Object() {bool, lMessage})
            Exit Sub
        End If
        If Me.lblRed.InvokeRequired Then
            Dim d As New SwitchDelegate(AddressOf Switch)
            Me.lblRed.Invoke(d, New Object() {bool, lMessage})
            Exit Sub
        End If
        If Me.Label2.InvokeRequired Then
            Dim d As New SwitchDelegate(AddressOf Switch)
            Me.Label2.Invoke(d, New Object() {bool, lMessage})
            Exit Sub
        End If

        ' False shows red with the caller's message, which is empty if none was given. True shows
        ' green with the fixed text "Connected".
        If Not bool Then
            Me.lblRed.Visible = True
            Me.lblGreen.Visible = False
            Me.Label2.Text = lMessage
        Else
            Me.lblRed.Visible = False
            Me.lblGreen.Visible = True
            Me.Label2.Text = "Connected"

        End If

    End Sub
#End Region

#Region "Checkstatus Error"

    ''' <summary>
    ''' Codes 400 and above count as errors: 400 through the Select, and anything above 400 through
    ''' the range check. For example, 500 returns True, while 200 matches nothing and returns False,
    ''' the default for a Boolean function.
    ''' </summary>
    Function CheckStatusErr() As Boolean
        Select Case mStatusCode
            Case 400, 401, 403, 404, 405, 412
                Return True
        End Select
        If mStatusCode > 400 Then Return True
        ' Status 5 asks for the request again; once the tries are used up it is an error.
        If mStatusCode = 5 Then Return True
    End Function
#End Region


End Class
