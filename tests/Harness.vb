Imports Newtonsoft.Json.Linq

''' <summary>
''' Drives the real program: settings files beside it, its own Sub Main in a process of its
''' own (Launcher), a branch database made from src/BranchSchema.sql through the SQL
''' Server stand-in, and the HO stand-in's store file (HO_STORE).
''' </summary>
Public Module Harness
    Public Const SqlServer As String = "127.0.0.1,14330"
    Public ReadOnly AppDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly ErrLogDir As String = Path.Combine(AppDir, "ErrLog")
    Public ReadOnly StoreFile As String = Environment.GetEnvironmentVariable("HO_STORE")

    Public Function ConnString(ByVal dbName As String) As String
        Return "Data Source=" & SqlServer & ";Initial Catalog=" & dbName & ";User ID=sa;Password=x;Pooling=false"
    End Function

    ''' <summary>A new, empty branch database with the schema and one control row.</summary>
    Public Sub NewBranchDb(ByVal dbName As String, ByVal syncName As String, ByVal ptype As String, Optional ByVal branchCode As String = "B1", Optional ByVal adminPanelCode As Integer = 0)
        Using con As New SqlConnection(ConnString("master"))
            con.Open()
            Call New SqlCommand("drop database if exists " & dbName, con).ExecuteNonQuery()
            Call New SqlCommand("create database " & dbName, con).ExecuteNonQuery()
        End Using
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(dir, "src", "BranchSchema.sql"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Exec(dbName, File.ReadAllText(Path.Combine(dir, "src", "BranchSchema.sql")))
        Exec(dbName, "insert into control (SyncNameHO, Ptype, BranchCode, AdminPanelCode, MaxOrdNo) values (@p0, @p1, @p2, @p3, 0)", syncName, ptype, branchCode, adminPanelCode)
    End Sub

    Public Sub Exec(ByVal dbName As String, ByVal sql As String, ParamArray values() As Object)
        Using con As New SqlConnection(ConnString(dbName))
            con.Open()
            Dim cmd As New SqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Rows(ByVal dbName As String, ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, ConnString(dbName))
            da.Fill(dt)
        End Using
        Return dt
    End Function

    Public Function Scalar(ByVal dbName As String, ByVal sql As String) As Object
        Return Rows(dbName, sql).Rows(0)(0)
    End Function

    ''' <summary>The rows of a query as one text: columns joined by columnSeparator, rows by rowSeparator.</summary>
    Public Function Joined(ByVal dbName As String, ByVal sql As String, Optional ByVal rowSeparator As String = ";", Optional ByVal columnSeparator As String = "|") As String
        Return String.Join(rowSeparator, Rows(dbName, sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(columnSeparator, r.ItemArray)))
    End Function

    ''' <summary>The date a LastSyncDt* row of modulename holds, or Nothing.</summary>
    Public Function SyncDate(ByVal dbName As String, ByVal caption As String) As Date?
        Dim dt As DataTable = Rows(dbName, "select Dt1 from modulename where mCaption='" & caption & "'")
        If dt.Rows.Count = 0 Then Return Nothing
        Return CDate(dt.Rows(0)(0))
    End Function

    Public Sub WriteStore(ByVal store As Object)
        File.WriteAllText(StoreFile, If(TypeOf store Is String, store, JObject.FromObject(store).ToString()))
    End Sub

    Public Function ReadStore() As JObject
        Return JObject.Parse(File.ReadAllText(StoreFile))
    End Function

    ''' <summary>ServerDetail.txt (and ESMDetail.txt when esmCode is given); the ErrLog folder emptied.</summary>
    Public Sub WriteSettings(ByVal databases As String, ByVal branch As String, Optional ByVal esmCode As String = Nothing)
        Dim dir As String = AppDir
        File.WriteAllLines(Path.Combine(dir, "ServerDetail.txt"), {SqlServer & ";" & databases, "sa", "x", branch, "60", "L", "127.0.0.1:8443"})
        File.Delete(Path.Combine(dir, "ESMDetail.txt"))
        If esmCode IsNot Nothing Then File.WriteAllText(Path.Combine(dir, "ESMDetail.txt"), esmCode)
        If Directory.Exists(Path.Combine(dir, "ErrLog")) Then Directory.Delete(Path.Combine(dir, "ErrLog"), True)
    End Sub

    Public Function ErrLog(ByVal name As String) As String
        Dim f As String = Path.Combine(ErrLogDir, name)
        Return If(File.Exists(f), File.ReadAllText(f), Nothing)
    End Function

    ''' <summary>
    ''' Starts the program (Launcher, this test assembly as an exe) with the settings files
    ''' beside it; Send passes it a Launcher command and returns the state line it answers.
    ''' </summary>
    Public Class Program
        Implements IDisposable
        Public ReadOnly Process As Process

        ''' <summary>locale, e.g. en_GB.UTF-8, sets the machine's regional settings (day-first dates).</summary>
        Public Sub New(Optional ByVal locale As String = Nothing)
            Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDir, "BranchSyncFromHO.Tests.exe") & """")
            info.UseShellExecute = False
            info.RedirectStandardInput = True
            info.RedirectStandardOutput = True
            info.EnvironmentVariables("MONO_IOMAP") = "all"
            If locale IsNot Nothing Then info.EnvironmentVariables("LC_ALL") = locale
            Process = Process.Start(info)
        End Sub

        Public Function Send(ByVal command As String) As String
            Process.StandardInput.WriteLine(command)
            Return Process.StandardOutput.ReadLine()
        End Function

        ''' <summary>One sync run, as the Synchronise button starts it, to its end.</summary>
        Public Function Synchronise() As String
            Return Send("sync")
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not Process.HasExited Then Process.Kill()
            Process.WaitForExit()
        End Sub
    End Class

    ''' <summary>Starts the program, runs one sync and ends it; returns the state line.</summary>
    Public Function SyncOnce(Optional ByVal locale As String = Nothing) As String
        Using p As New Program(locale)
            Return p.Synchronise()
        End Using
    End Function

    Public Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal seconds As Integer)
        Dim until As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > until Then Throw New TimeoutException("condition not met in " & seconds & " s")
            Thread.Sleep(100)
        Loop
    End Sub
End Module
