' Part of the SQL Server stand-in: turns the T-SQL the program sends into MariaDB statements
' (run with sql_mode MSSQL, which already takes [name] quoting).
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Any T-SQL the rewrites below do not cover reaches MariaDB as written, so it is accepted or
''' refused by MariaDB's rules rather than SQL Server's.
''' </summary>
Module TSql
    Const RX As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    ReadOnly DateForms As String() = {"d-MMM-yyyy", "d-MMM-yy", "M/d/yyyy H:mm:ss", "M/d/yyyy h:mm:ss tt", "M/d/yyyy"}

    ' The MariaDB statements of a batch, each with whether its DONE carries a row count.
    Function Translate(text As String, ps As Dictionary(Of String, Object)) As List(Of (String, Boolean))
        ' String literals and @parameters become numbered marks (chr 1, n, chr 2) while the rest is rewritten.
        Dim lits As New List(Of String), sb As New StringBuilder, i = 0
        While i < text.Length
            Dim c = text(i), j = i + 1
            If c = "'"c Then
                Dim v As New StringBuilder
                While j < text.Length AndAlso (text(j) <> "'"c OrElse j + 1 < text.Length AndAlso text(j + 1) = "'"c)
                    v.Append(text(j))
                    j += If(text(j) = "'"c, 2, 1)
                End While
                sb.Append(Lit(lits, v.ToString()))
                j += 1
            ElseIf c = "-"c AndAlso j < text.Length AndAlso text(j) = "-"c Then
                j = text.IndexOf(ChrW(10), i)
                If j < 0 Then j = text.Length
            ElseIf c = "@"c AndAlso ps IsNot Nothing Then
                While j < text.Length AndAlso (Char.IsLetterOrDigit(text(j)) OrElse text(j) = "_"c)
                    j += 1
                End While
                Dim name = text.Substring(i + 1, j - i - 1)
                ' An @name that is not a given parameter is left as a MariaDB user variable, null
                ' when unset, where SQL Server refuses an undeclared variable.
                If ps.ContainsKey(name) Then sb.Append(Param(lits, ps(name))) Else sb.Append(text, i, j - i)
            Else
                sb.Append(c)
            End If
            i = j
        End While
        Dim res As New List(Of (String, Boolean))
        Dim body = Regex.Replace(sb.ToString(), "^\s*go\s*$", "", RX Or RegexOptions.Multiline)
        For Each part In Regex.Split(body, ";|\n(?=\s*(?:create|drop|alter|insert|update|delete)\b)", RX)
            If part.Trim() = "" Then Continue For
            Dim s = Rewrite(part.Trim(), lits)
            s = Regex.Replace(s, ChrW(1) & "(\d+)" & ChrW(2), Function(m) lits(CInt(m.Groups(1).Value)))
            res.Add((s, Not Regex.IsMatch(part, "^\s*(create|drop|alter)\b", RX)))
        Next
        Return res
    End Function

    Function Mark(lits As List(Of String), sql As String) As String
        lits.Add(sql)
        Return ChrW(1) & (lits.Count - 1) & ChrW(2)
    End Function

    ' A string literal; one that is a date as VB writes it becomes yyyy-MM-dd HH:mm:ss.
    Function Lit(lits As List(Of String), s As String) As String
        Dim d As DateTime
        If DateTime.TryParseExact(s, DateForms, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            ' This error comes for any string literal in these forms before 1753, even one never
            ' converted to datetime; SQL Server raises it only on that conversion.
            If d.Year < 1753 Then Throw New SqlFail(242, "The conversion of a varchar data type to a datetime data type resulted in an out-of-range value.")
            s = d.ToString("yyyy-MM-dd HH:mm:ss")
        End If
        Return Mark(lits, "'" & s.Replace("'", "''") & "'")
    End Function

    Function Param(lits As List(Of String), v As Object) As String
        If TypeOf v Is String Then Return Lit(lits, v)
        If IsDBNull(v) Then Return Mark(lits, "NULL")
        If TypeOf v Is DateTime Then Return Mark(lits, "timestamp" & CDate(v).ToString("\'yyyy-MM-dd HH:mm:ss.fff\'"))
        If TypeOf v Is Boolean Then Return Mark(lits, If(CBool(v), "1", "0"))
        If TypeOf v Is Double Then Return Mark(lits, CDbl(v).ToString("E16", CultureInfo.InvariantCulture))
        Return Mark(lits, Convert.ToString(v, CultureInfo.InvariantCulture))
    End Function

    Function Rewrite(s As String, lits As List(Of String)) As String
        s = Regex.Replace(s, "\bwith\s*\(\s*nolock\s*\)", "", RX)
        s = Regex.Replace(s, "\bisnull\s*\(", "ifnull(", RX)
        s = Regex.Replace(s, "\bgetdate\s*\(\s*\)", "now()", RX)
        s = Regex.Replace(s, "(\[dbo\]|\bdbo)\.", "", RX)
        s = Regex.Replace(s, "\bn?varchar\s*\(\s*max\s*\)", "longtext", RX)
        s = Conv(s)
        If Regex.IsMatch(s, "^(create|alter)\b", RX) Then
            s = Regex.Replace(s, "\bfloat\b", "double", RX)
            s = Regex.Replace(s, "\bidentity\b(\s*\(\s*\d+\s*,\s*\d+\s*\))?", If(Regex.IsMatch(s, "primary\s+key", RX), "auto_increment", "auto_increment primary key"), RX)
        End If
        ' select top N ... -> select ... limit N
        Dim m = Regex.Match(s, "^select\s+(distinct\s+)?top\s+(\d+)\s", RX)
        If m.Success Then s = "select " & m.Groups(1).Value & s.Substring(m.Length) & " limit " & m.Groups(2).Value
        ' select <list> into T from ... -> create table T as select <list> from ...; a '' column gets room
        m = Regex.Match(s, "^select\s+(.*?)\binto\s+(\S+)\s+(from\b.*)$", RX)
        If m.Success Then
            s = "create table " & m.Groups(2).Value & " as select " & m.Groups(1).Value & m.Groups(3).Value
            s = Regex.Replace(s, ChrW(1) & "(\d+)" & ChrW(2), Function(x) If(lits(CInt(x.Groups(1).Value)) = "''", "cast('' as char(255))", x.Value))
        End If
        ' update a set ... from T a [joins] [where ...] -> update T a [joins] set ... [where ...]
        ' (a from after a where, as in a subquery, is no update-from)
        m = Regex.Match(s, "^update\s+\w+\s+set\s+((?:(?!\bwhere\b).)*?)\s+from\s+(\w+(?:\s+(?!(?:inner|left|right|join|where)\b)\w+)?)(.*?)(\s+where\s.*)?$", RX)
        If m.Success Then s = "update " & m.Groups(2).Value & m.Groups(3).Value & " set " & m.Groups(1).Value & m.Groups(4).Value
        ' alter table T add A ..., B ... -> add (A ..., B ...)
        m = Regex.Match(s, "^(alter\s+table\s+\S+\s+add)\s+([^(].*)$", RX)
        If m.Success AndAlso Regex.Replace(m.Groups(2).Value, "\([^()]*\)", "").Contains(",") Then s = m.Groups(1).Value & " (" & m.Groups(2).Value & ")"
        Return s
    End Function

    ' convert(type, e[, style]) -> cast(e as type'); style 108 (hh:mi:ss) -> date_format.
    Function Conv(s As String) As String
        Dim m = Regex.Match(s, "\bconvert\s*\(", RX)
        While m.Success
            Dim parts As New List(Of String), st = m.Index + m.Length, depth = 0, j = st
            For j = st To s.Length - 1
                If s(j) = "("c Then depth += 1
                If s(j) = ")"c Then depth -= 1
                If depth < 0 OrElse depth = 0 AndAlso s(j) = ","c Then parts.Add(s.Substring(st, j - st)) : st = j + 1
                If depth < 0 Then Exit For
            Next
            If parts.Count < 2 Then Return s
            Dim ty = parts(0).Trim().ToLowerInvariant(), e = Conv(parts(1)), r As String
            Dim len = Regex.Match(ty, "^n?(?:var)?char\s*\(\s*(\d+)\s*\)$")
            If parts.Count > 2 AndAlso parts(2).Trim() = "108" Then
                r = "left(date_format(" & e & ",'%H:%i:%s')," & If(len.Success, len.Groups(1).Value, "8") & ")"
            ElseIf Regex.IsMatch(ty, "^(big|small|tiny)?int(eger)?$") Then
                r = "cast(" & e & " as signed)"
            ElseIf len.Success Then
                r = "cast(" & e & " as char(" & len.Groups(1).Value & "))"
            Else
                r = "cast(" & e & " as " & If(ty = "float", "double", ty) & ")"
            End If
            s = s.Substring(0, m.Index) & r & s.Substring(j + 1)
            m = Regex.Match(s, "\bconvert\s*\(", RX)
        End While
        Return s
    End Function
End Module
