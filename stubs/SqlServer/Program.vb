' SQL Server stand-in for the tests: answers the part of TDS 7.4 that System.Data.SqlClient uses
' (no encryption) on 127.0.0.1:14330 and runs every statement, turned into MariaDB SQL by
' TSql.Translate, on the MariaDB database of the same name, one MariaDB session a connection.
' Usage: SqlServer <MariaDB socket file>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Numerics
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

''' <summary>
''' Each connection gets its own background thread, and no user name or password is checked, where
''' SQL Server authenticates every login.
''' </summary>
Module Program
    Public MariaCs As String

    Sub Main(args As String())
        MariaCs = "Server=" & args(0) & ";Protocol=Unix;User ID=root;SslMode=None;Pooling=false;" &
            "AllowUserVariables=true;ConvertZeroDateTime=true;GuidFormat=None;Default Command Timeout=0"
        Dim l As New TcpListener(IPAddress.Loopback, 14330)
        l.Start()
        Do
            Dim s As New Session(l.AcceptTcpClient())
            Dim t As New Threading.Thread(AddressOf s.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub
End Module

''' An error to send back as SQL Server's (number and text).
Class SqlFail
    Inherits Exception
    Public Num As Integer
    Sub New(n As Integer, m As String)
        MyBase.New(m)
        Num = n
    End Sub
End Class

Class Session
    ReadOnly Tcp As TcpClient, Net As NetworkStream
    ReadOnly Buf As New MemoryStream, W As New BinaryWriter(Buf)
    Dim Db As MySqlConnection
    Dim LastDone As Long = -1, TxId As Long, Reset As Boolean

    Sub New(c As TcpClient)
        Tcp = c
        Tcp.NoDelay = True
        Net = c.GetStream()
    End Sub

    Sub Run()
        Try
            Dim type As Byte
            If Receive(type) Is Nothing Then Return
            ' PRELOGIN answer: VERSION, ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT, MARS off
            W.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                12, 0, 7, &HD0, 0, 0, 2, 0, 0})
            Flush()
            Dim m = Receive(type)
            If m Is Nothing OrElse Not Login(m) Then Return
            Do
                m = Receive(type)
                If m Is Nothing Then Exit Do
                Try
                    ' A reset-connection request only rolls back here; SQL Server would also
                    ' restore the session's database, SET options and other state.
                    If Reset Then Sql("rollback")
                    Reset = False
                    Select Case type
                        Case 1 : Exec(Text(m, BitConverter.ToInt32(m, 0), m.Length), Nothing, &HFD)
                        Case 3 : Rpc(m)
                        Case 14 : TransMgr(m)
                        ' Requests are read one at a time, so an attention is only answered after
                        ' the batch it meant to cancel has finished, where SQL Server stops that
                        ' batch.
                        Case 6 : Done(&HFD, &H20, 0, 0)
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    Buf.SetLength(0)
                    Fail(ex, &HFD)
                End Try
                If LastDone < 0 Then Done(&HFD, 0, 0, 0)
                Buf.GetBuffer()(LastDone) = Buf.GetBuffer()(LastDone) And &HFE  ' last DONE is final
                Flush()
            Loop
        Catch ex As Exception
            If Not TypeOf ex Is IOException Then Console.Error.WriteLine(ex)
        Finally
            If Db IsNot Nothing Then Db.Dispose()
            Tcp.Close()
        End Try
    End Sub

    ' One client message (its packets joined), Nothing when the client is gone.
    Function Receive(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        Do
            If Not Fill(h) Then Return Nothing
            type = h(0)
            If (h(1) And 8) <> 0 Then Reset = True
            Dim b(h(2) * 256 + h(3) - 9) As Byte
            If Not Fill(b) Then Return Nothing
            ms.Write(b, 0, b.Length)
        Loop While (h(1) And 1) = 0
        Return ms.ToArray()
    End Function

    Function Fill(b As Byte()) As Boolean
        Dim n = 0
        While n < b.Length
            Dim k = Net.Read(b, n, b.Length - n)
            If k <= 0 Then Return False
            n += k
        End While
        Return True
    End Function

    ' Sends the tokens written so far as tabular-result packets of at most 4096 bytes.
    Sub Flush()
        Dim d = Buf.ToArray(), p = 0, id = 1
        Buf.SetLength(0)
        LastDone = -1
        Do
            Dim n = Math.Min(4088, d.Length - p)
            Dim pk(n + 7) As Byte
            pk(0) = 4 : pk(1) = If(p + n >= d.Length, 1, 0) : pk(2) = (n + 8) >> 8 : pk(3) = (n + 8) And 255 : pk(6) = id And 255
            Array.Copy(d, p, pk, 8, n)
            Net.Write(pk, 0, pk.Length)
            p += n : id += 1
        Loop While p < d.Length
    End Sub

    Function Login(m As Byte()) As Boolean
        ' Only the database name is read from the login record; the requested packet size is
        ' ignored and 4096 is always reported.
        Dim name = Text(m, BitConverter.ToUInt16(m, 68), BitConverter.ToUInt16(m, 68) + 2 * BitConverter.ToUInt16(m, 70))
        If name = "" Then name = "master"
        Db = New MySqlConnection(MariaCs)
        Db.Open()
        Sql("set sql_mode='MSSQL,NO_BACKSLASH_ESCAPES', tx_isolation='READ-COMMITTED'")
        If Not name.Equals("master", StringComparison.OrdinalIgnoreCase) Then
            Try
                Sql("use `" & name.Replace("`", "``") & "`")
            Catch ex As MySqlException
                Err(4060, 11, "Cannot open database """ & name & """ requested by the login. The login failed.")
                Done(&HFD, 2, 0, 0)
                Flush()
                Return False
            End Try
        End If
        Env(1, BV(name), BV("master"))
        Env(7, New Byte() {5, 9, 4, &HD0, 0, &H34}, New Byte() {0})  ' collation Latin1_General CI_AS
        Env(4, BV("4096"), BV("4096"))
        Tok(&HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(BV("SqlServer stand-in")).Concat(New Byte() {12, 0, 7, &HD0}).ToArray())
        Done(&HFD, 0, 0, 0)
        Flush()
        Return True
    End Function

    Sub Sql(s As String)
        Using c As New MySqlCommand(s, Db)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ' Runs a T-SQL text: a result set or a row count (DONE / DONEINPROC) for each statement.
    Function Exec(sqlText As String, ps As Dictionary(Of String, Object), tok As Byte) As Boolean
        Try
            For Each st In TSql.Translate(sqlText, ps)
                Using c As New MySqlCommand(st.Item1, Db), r = c.ExecuteReader()
                    If r.FieldCount > 0 Then
                        Done(tok, &H11, &HC1, Rows(r))
                    Else
                        r.Close()
                        Done(tok, If(st.Item2, &H11, 1), 0, Math.Max(r.RecordsAffected, 0))
                    End If
                End Using
            Next
            Return True
        Catch ex As Exception When Not TypeOf ex Is IOException
            Fail(ex, tok)
            Return False
        End Try
    End Function

    Sub Fail(ex As Exception, tok As Byte)
        ' Errors carry MariaDB's own numbers, or 50000 for other failures, always at severity 16,
        ' not the numbers and severities SQL Server would give.
        Dim num = If(TryCast(ex, MySqlException)?.Number, If(TryCast(ex, SqlFail)?.Num, 50000))
        Err(num, 16, ex.Message)
        Done(tok, 3, 0, 0)
    End Sub

    ' sp_executesql: statement, parameter list, then the values.
    Sub Rpc(m As Byte())
        ' The procedure name or id is skipped unread and every RPC is run as sp_executesql, unlike
        ' SQL Server, which runs the procedure named.
        Dim p = BitConverter.ToInt32(m, 0)
        Dim nl = BitConverter.ToUInt16(m, p)
        p += 4 + If(nl = &HFFFF, 2, nl * 2)
        Dim names As New List(Of String), vals As New List(Of Object)
        While p < m.Length
            names.Add(Text(m, p + 1, p + 1 + 2 * m(p)))
            p += 2 + 2 * m(p)
            vals.Add(Value(m, p))
        End While
        Dim ps As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For i = 2 To vals.Count - 1
            ps(names(i).TrimStart("@"c)) = vals(i)
        Next
        Dim ok = Exec(vals(0), ps, &HFF)
        ' Only a return status of 0 follows; output parameters get no RETURNVALUE token, which SQL
        ' Server sends for each.
        W.Write(CByte(&H79)) : W.Write(0)
        Done(&HFE, If(ok, 0, 2), 0, 0)
    End Sub

    ' One RPC parameter value (TYPE_INFO then the value).
    Function Value(m As Byte(), ByRef p As Integer) As Object
        Dim t = m(p), at As Integer, n As Integer
        Select Case t
            Case &H26, &H6D, &H68, &H6F  ' INTN FLTN BITN DATETIMN
                n = m(p + 2) : at = p + 3 : p = at + n
                If n = 0 Then Return DBNull.Value
                If t = &H6D Then Return If(n = 8, BitConverter.ToDouble(m, at), BitConverter.ToSingle(m, at))
                If t = &H68 Then Return m(at) <> 0
                If t = &H6F Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddTicks(BitConverter.ToUInt32(m, at + 4) * 100000L \ 3)
                Return If(n = 8, BitConverter.ToInt64(m, at), If(n = 4, BitConverter.ToInt32(m, at), If(n = 2, BitConverter.ToInt16(m, at), m(at))))
            Case &H6A, &H6C  ' DECIMALN NUMERICN
                n = m(p + 4) : at = p + 5 : p = at + n
                If n = 0 Then Return DBNull.Value
                Dim b(15) As Byte
                Array.Copy(m, at + 1, b, 0, n - 1)
                Return New Decimal(BitConverter.ToInt32(b, 0), BitConverter.ToInt32(b, 4), BitConverter.ToInt32(b, 8), m(at) = 0, m(at - 2))
            Case &HE7, &HA7, &HEF, &HAF  ' NVARCHAR VARCHAR NCHAR CHAR (PLP when max)
                Dim ms As New MemoryStream, max = BitConverter.ToUInt16(m, p + 1)
                p += 8
                If max = &HFFFF Then
                    If BitConverter.ToInt64(m, p) = -1 Then p += 8 : Return DBNull.Value
                    p += 8
                    Do
                        n = BitConverter.ToInt32(m, p) : p += 4
                        ms.Write(m, p, n) : p += n
                    Loop While n > 0
                Else
                    n = BitConverter.ToUInt16(m, p) : p += 2
                    If n = &HFFFF Then Return DBNull.Value
                    ms.Write(m, p, n) : p += n
                End If
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(ms.ToArray())
            Case &H63, &H23  ' NTEXT TEXT (long statements): max length, collation, length, data
                n = BitConverter.ToInt32(m, p + 10) : at = p + 14 : p = at + Math.Max(n, 0)
                If n < 0 Then Return DBNull.Value
                Return If(t = &H63, Encoding.Unicode, Encoding.Latin1).GetString(m, at, n)
        End Select
        Throw New SqlFail(50000, "parameter type " & t & " is not supported")
    End Function

    ' TransMgrReq: begin (5), commit (7), rollback (8), answered by ENVCHANGE 8/9/10.
    Sub TransMgr(m As Byte())
        ' The isolation level and transaction name in a begin request are not read, and other
        ' request types such as savepoints do nothing but still get a DONE.
        Dim rt = BitConverter.ToUInt16(m, BitConverter.ToInt32(m, 0))
        If rt = 5 Then
            Sql("start transaction")
            TxId += 1
            Env(8, New Byte() {8}.Concat(BitConverter.GetBytes(TxId)).ToArray(), New Byte() {0})
        ElseIf rt = 7 OrElse rt = 8 Then
            Sql(If(rt = 7, "commit", "rollback"))
            Env(If(rt = 7, 9, 10), New Byte() {0}, New Byte() {8}.Concat(BitConverter.GetBytes(TxId)).ToArray())
        End If
        Done(&HFD, 0, 0, 0)
    End Sub

    ' COLMETADATA and ROWs of a result set; returns the row count.
    Function Rows(r As MySqlDataReader) As Integer
        Dim n = r.FieldCount, data As New List(Of Object()), k(n - 1) As Char, sc(n - 1) As Byte
        While r.Read()
            Dim v(n - 1) As Object
            r.GetValues(v)
            data.Add(v)
        End While
        W.Write(CByte(&H81)) : W.Write(CUShort(n))
        For i = 0 To n - 1
            Dim ix = i, vs = data.Select(Function(x) x(ix)).Where(Function(x) Not IsDBNull(x)).ToList()
            ' Column types come from the values returned, not the column definitions, so one query
            ' can give int on one set of rows and bigint, decimal(38, s) or datetime on another;
            ' SQL Server sends the declared type.
            Select Case Type.GetTypeCode(r.GetFieldType(i))
                Case TypeCode.Boolean To TypeCode.UInt64, TypeCode.Decimal
                    If vs.All(Function(x) (Decimal.GetBits(Convert.ToDecimal(x))(3) And &HFF0000) = 0) Then
                        k(i) = If(vs.All(Function(x) Math.Abs(Convert.ToDecimal(x)) <= Integer.MaxValue), "4"c, "8"c)
                    Else
                        k(i) = "D"c
                        sc(i) = vs.Max(Function(x) (Decimal.GetBits(Convert.ToDecimal(x))(3) >> 16) And 255)
                    End If
                Case TypeCode.Single, TypeCode.Double : k(i) = "F"c
                Case TypeCode.DateTime : k(i) = "T"c
                Case Else  ' text; what is all datetime text (ifnull(date,'')) stays a datetime, as in SQL Server
                    k(i) = If(vs.Any(Function(x) Str(x).Length > 4000), "P"c, "S"c)
                    If vs.Any(Function(x) Str(x) <> "") AndAlso vs.All(Function(x) Regex.IsMatch(Str(x), "^(\d{4}-\d\d-\d\d \d\d:\d\d:\d\d)?$")) Then k(i) = "T"c
            End Select
            W.Write(0) : W.Write(CUShort(1))  ' user type, nullable
            Select Case k(i)
                Case "4"c, "8"c : W.Write(New Byte() {&H26, If(k(i) = "4"c, 4, 8)})
                Case "F"c : W.Write(New Byte() {&H6D, 8})
                Case "T"c : W.Write(New Byte() {&H6F, 8})
                Case "D"c : W.Write(New Byte() {&H6A, 17, 38, sc(i)})
                ' Text columns are all sent as nvarchar with one fixed collation, whatever their
                ' MariaDB type or character set.
                Case Else : W.Write(CByte(&HE7)) : W.Write(CUShort(If(k(i) = "P"c, &HFFFF, 8000))) : W.Write(New Byte() {9, 4, &HD0, 0, &H34})
            End Select
            Dim nm = r.GetName(i)
            W.Write(BV(nm.Substring(0, Math.Min(nm.Length, 128))))
        Next
        For Each v In data
            W.Write(CByte(&HD1))
            For i = 0 To n - 1
                Dim x = v(i), nul = IsDBNull(x)
                Select Case k(i)
                    Case "4"c : W.Write(CByte(If(nul, 0, 4))) : If Not nul Then W.Write(Convert.ToInt32(x))
                    Case "8"c : W.Write(CByte(If(nul, 0, 8))) : If Not nul Then W.Write(Convert.ToInt64(x))
                    Case "F"c : W.Write(CByte(If(nul, 0, 8))) : If Not nul Then W.Write(Convert.ToDouble(x))
                    Case "T"c
                        W.Write(CByte(If(nul, 0, 8)))
                        If nul Then Continue For
                        Dim d As DateTime = If(TypeOf x Is DateTime, CDate(x), If(CStr(x) = "", New DateTime(1900, 1, 1), DateTime.Parse(CStr(x), Globalization.CultureInfo.InvariantCulture)))
                        W.Write(CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)) : W.Write(CUInt(d.TimeOfDay.Ticks * 3 \ 100000))
                    Case "D"c
                        W.Write(CByte(If(nul, 0, 17)))
                        If nul Then Continue For
                        Dim d = Convert.ToDecimal(x), f = 1D
                        For j = 1 To sc(i) : f *= 10 : Next
                        Dim b = New BigInteger(Decimal.Truncate(Math.Abs(d) * f)).ToByteArray()
                        Array.Resize(b, 16)
                        W.Write(CByte(If(d < 0, 0, 1))) : W.Write(b)
                    Case "S"c
                        If nul Then W.Write(CUShort(&HFFFF)) : Continue For
                        Dim b = Encoding.Unicode.GetBytes(Str(x))
                        W.Write(CUShort(b.Length)) : W.Write(b)
                    Case Else
                        If nul Then W.Write(-1L) : Continue For
                        Dim b = Encoding.Unicode.GetBytes(Str(x))
                        W.Write(CLng(b.Length))
                        If b.Length > 0 Then W.Write(b.Length) : W.Write(b)
                        W.Write(0)
                End Select
            Next
        Next
        Return data.Count
    End Function

    Shared Function Str(x As Object) As String
        If TypeOf x Is Byte() Then Return Encoding.UTF8.GetString(CType(x, Byte()))
        Return Convert.ToString(x, Globalization.CultureInfo.InvariantCulture)
    End Function

    Shared Function Text(m As Byte(), a As Integer, b As Integer) As String
        Return Encoding.Unicode.GetString(m, a, b - a)
    End Function

    Shared Function BV(s As String) As Byte()  ' B_VARCHAR
        Return New Byte() {s.Length}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Sub Tok(t As Byte, body As Byte())
        W.Write(t) : W.Write(CUShort(body.Length)) : W.Write(body)
    End Sub

    Sub Env(t As Byte, nv As Byte(), ov As Byte())
        Tok(&HE3, New Byte() {t}.Concat(nv).Concat(ov).ToArray())
    End Sub

    Sub Err(num As Integer, cls As Byte, msg As String)
        Dim ms As New MemoryStream, w As New BinaryWriter(ms)
        w.Write(num) : w.Write(CByte(1)) : w.Write(cls) : w.Write(CUShort(msg.Length))
        w.Write(Encoding.Unicode.GetBytes(msg)) : w.Write(BV("stub")) : w.Write(BV("")) : w.Write(1)
        Tok(&HAA, ms.ToArray())
    End Sub

    ' DONE (FD), DONEPROC (FE) or DONEINPROC (FF); status bits: 1 more, 2 error, &H10 count, &H20 attention.
    Sub Done(t As Byte, status As Integer, cmd As Integer, count As Long)
        W.Write(t)
        LastDone = Buf.Position
        W.Write(CUShort(status)) : W.Write(CUShort(cmd)) : W.Write(count)
    End Sub
End Class
