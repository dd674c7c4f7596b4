Imports System.Text.RegularExpressions

''' <summary>
''' Rewrites the T-SQL that the library sends into text MariaDB reads the same way. Rules work on the
''' text outside string literals; literals only get the date-format rule and backslash doubling.
''' </summary>
Public Class TSqlRewriter

    Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant

    Public Shared Function Rewrite(Sql As String) As String
        Return Rewrite(Sql, Nothing, False)
    End Function

    ''' <summary>
    ''' BitColumns receives the aliases of CAST(… AS bit) columns (sent back as bit); FmtOnly tells that
    ''' the batch asked SET FMTONLY ON (metadata only).
    ''' </summary>
    Public Shared Function Rewrite(Sql As String, BitColumns As ISet(Of String), ByRef FmtOnly As Boolean) As String
        Dim Literals As New List(Of String)
        Dim s = Mask(Sql, Literals)
        Dim Fmt = False

        ' Session options SqlClient or callers may send: accepted and dropped.
        s = Regex.Replace(s, "\bSET\s+(FMTONLY|NO_BROWSETABLE|NOCOUNT|ANSI_NULLS|QUOTED_IDENTIFIER|ARITHABORT|XACT_ABORT)\s+(ON|OFF)\b\s*;?",
                          Function(m)
                              If m.Groups(1).Value.Equals("FMTONLY", StringComparison.OrdinalIgnoreCase) Then Fmt = m.Groups(2).Value.Equals("ON", StringComparison.OrdinalIgnoreCase) OrElse Fmt
                              Return " "
                          End Function, Opts)
        FmtOnly = Fmt

        ' [name] → `name`; dbo. prefixes dropped.
        s = Regex.Replace(s, "\[([^\]\r\n]*)\]", "`$1`")
        s = Regex.Replace(s, "(?<![\w.`])(dbo|`dbo`)\.", "", Opts)

        ' Functions with another name.
        s = Regex.Replace(s, "\bISNULL\s*\(", "IFNULL(", Opts)
        s = Regex.Replace(s, "\bLEN\s*\(", "CHAR_LENGTH(", Opts)
        s = Regex.Replace(s, "\bGETDATE\s*\(\s*\)", "NOW(3)", Opts)

        ' CONVERT(CHAR(8), x, 112) → DATE_FORMAT(x, '%Y%m%d'); CONVERT(VARCHAR(n), x) → CAST(x AS CHAR).
        s = RewriteCalls(s, "CONVERT", Function(Args, Rest)
                                           If Args.Count < 2 OrElse Not Regex.IsMatch(Args(0), "^\s*N?(VAR)?CHAR\s*(\(\s*\d+\s*\))?\s*$", Opts) Then Return Nothing
                                           If Args.Count = 3 AndAlso Args(2).Trim() = "112" Then Return "DATE_FORMAT(" & Args(1).Trim() & ", '%Y%m%d')"
                                           If Args.Count = 2 Then Return "CAST(" & Args(1).Trim() & " AS CHAR)"
                                           Return Nothing
                                       End Function)

        ' CAST(x AS bit) → (x) <> 0, a 0/1; its alias is noted so that the column goes back as bit.
        s = RewriteCalls(s, "CAST", Function(Args, Rest)
                                        If Args.Count <> 1 Then Return Nothing
                                        Dim m = Regex.Match(Args(0), "^(.*)\s+AS\s+bit\s*$", Opts Or RegexOptions.Singleline)
                                        If Not m.Success Then Return Nothing
                                        Dim a = Regex.Match(Rest, "^\s*AS\s+`?(\w+)`?", Opts)
                                        If a.Success AndAlso BitColumns IsNot Nothing Then BitColumns.Add(a.Groups(1).Value)
                                        Return "((" & m.Groups(1).Value.Trim() & ") <> 0)"
                                    End Function)

        s = RewriteTop(s)

        ' Drop empty statements left by the session options.
        s = Regex.Replace(s, ";(\s*;)+", ";")
        s = s.Trim().TrimStart(";"c).Trim()

        Return Regex.Replace(s, ChrW(1) & "(\d+)" & ChrW(2), Function(m) RewriteLiteral(Literals(CInt(m.Groups(1).Value))))
    End Function

    ''' <summary>Replaces each 'string literal' by a placeholder \u0001n\u0002 and keeps it in Literals.</summary>
    Private Shared Function Mask(Sql As String, Literals As List(Of String)) As String
        Dim sb As New Text.StringBuilder
        Dim i = 0
        While i < Sql.Length
            If Sql(i) = "'"c Then
                Dim j = i + 1
                Do While j < Sql.Length
                    If Sql(j) = "'"c Then
                        If j + 1 < Sql.Length AndAlso Sql(j + 1) = "'"c Then j += 2 : Continue Do
                        Exit Do
                    End If
                    j += 1
                Loop
                j = Math.Min(j, Sql.Length - 1)
                Literals.Add(Sql.Substring(i, j - i + 1))
                sb.Append(ChrW(1)).Append(Literals.Count - 1).Append(ChrW(2))
                i = j + 1
            Else
                sb.Append(Sql(i))
                i += 1
            End If
        End While
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 'yyyyMMdd hh:mm[:ss[.fff]]' (a valid date) → 'yyyy-MM-dd hh:mm[:ss[.fff]]'; backslashes doubled
    ''' (T-SQL has no backslash escapes). A plain 'yyyyMMdd' keeps its text: MariaDB reads it as a date where it
    ''' meets a date column, and a text column still matches it.
    ''' </summary>
    Private Shared Function RewriteLiteral(Lit As String) As String
        Dim m = Regex.Match(Lit, "^'(\d{4})(\d{2})(\d{2})\s+(\d{1,2}):(\d{2})(?::(\d{2})(?:\.(\d{1,3}))?)?'$")
        If m.Success Then
            Dim y = CInt(m.Groups(1).Value), mo = CInt(m.Groups(2).Value), d = CInt(m.Groups(3).Value)
            If y >= 1 AndAlso mo >= 1 AndAlso mo <= 12 AndAlso d >= 1 AndAlso d <= DateTime.DaysInMonth(y, mo) Then
                Dim r = String.Format("{0}-{1}-{2} {3}:{4}", m.Groups(1).Value, m.Groups(2).Value, m.Groups(3).Value,
                                      m.Groups(4).Value.PadLeft(2, "0"c), m.Groups(5).Value)
                If m.Groups(6).Success Then r &= ":" & m.Groups(6).Value
                If m.Groups(7).Success Then
                    ' Milliseconds snap to SQL Server's datetime grid of 1/300 s, as the stored values did.
                    Dim t = DateTime.ParseExact(r.Substring(0, 19), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
                    Dim Ticks = Math.Floor((t.TimeOfDay.TotalMilliseconds + CInt(m.Groups(7).Value.PadRight(3, "0"c))) * 0.3 + 0.5)
                    r = t.Date.AddMilliseconds(Math.Floor(Ticks / 0.3 + 0.5)).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture)
                End If
                Return "'" & r & "'"
            End If
        End If
        Return Lit.Replace("\", "\\")
    End Function

    ''' <summary>
    ''' For each call Name( … ) (innermost first), asks Rule for a replacement given the arguments split
    ''' at top-level commas and the text after the call; Nothing keeps the call.
    ''' </summary>
    Private Shared Function RewriteCalls(s As String, Name As String, Rule As Func(Of List(Of String), String, String)) As String
        Dim Starts = Regex.Matches(s, "\b" & Name & "\s*\(", Opts).Cast(Of Match)().Reverse().ToList()
        For Each m In Starts
            Dim Open = m.Index + m.Length - 1
            Dim Close = FindClose(s, Open)
            If Close < 0 Then Continue For
            Dim Args As New List(Of String)
            Dim Depth = 0, From = Open + 1
            For i = Open + 1 To Close - 1
                If s(i) = "("c Then Depth += 1
                If s(i) = ")"c Then Depth -= 1
                If s(i) = ","c AndAlso Depth = 0 Then Args.Add(s.Substring(From, i - From)) : From = i + 1
            Next
            Args.Add(s.Substring(From, Close - From))
            Dim Repl = Rule(Args, s.Substring(Close + 1))
            If Repl IsNot Nothing Then s = s.Substring(0, m.Index) & Repl & s.Substring(Close + 1)
        Next
        Return s
    End Function

    Private Shared Function FindClose(s As String, Open As Integer) As Integer
        Dim Depth = 0
        For i = Open To s.Length - 1
            If s(i) = "("c Then Depth += 1
            If s(i) = ")"c Then
                Depth -= 1
                If Depth = 0 Then Return i
            End If
        Next
        Return -1
    End Function

    ''' <summary>SELECT [DISTINCT] TOP n / TOP (n) … → SELECT [DISTINCT] … LIMIT n at the end of that SELECT.</summary>
    Private Shared Function RewriteTop(s As String) As String
        Do
            Dim m = Regex.Match(s, "\bSELECT(\s+DISTINCT)?\s+TOP\s*(?:\(\s*(\d+)\s*\)|(\d+)\b)\s*", Opts)
            If Not m.Success Then Return s
            Dim n = If(m.Groups(2).Success, m.Groups(2).Value, m.Groups(3).Value)
            Dim i = m.Index + m.Length, Depth = 0
            While i < s.Length
                If s(i) = "("c Then
                    Depth += 1
                ElseIf s(i) = ")"c Then
                    If Depth = 0 Then Exit While
                    Depth -= 1
                ElseIf s(i) = ";"c AndAlso Depth = 0 Then
                    Exit While
                End If
                i += 1
            End While
            Dim j = i
            While j > m.Index + m.Length AndAlso Char.IsWhiteSpace(s(j - 1))
                j -= 1
            End While
            s = s.Substring(0, j) & " LIMIT " & n & s.Substring(j)
            s = s.Substring(0, m.Index) & "SELECT" & m.Groups(1).Value & " " & s.Substring(m.Index + m.Length)
        Loop
    End Function

End Class
