' Stand-in for SQL Server (a small TDS server on PostgreSQL), not the real thing.
' Turns the T-SQL that the given code sends into PostgreSQL. A small tokenizer keeps string
' literals, dollar-quoted bodies, quoted names and comments untouched, so SQL written for
' PostgreSQL passes through unchanged.
Imports System.Text
Imports System.Text.RegularExpressions

Public Class Translation
    Public Sql As String
    Public UsedDb As String          ' the database of the last USE, Nothing when none
End Class

Public Module Translator
    Private Enum TK
        Ws
        Comment
        Str
        Word
        QIdent
        Bracket
        Punct
    End Enum

    Private Class Tok
        Public Kind As TK
        Public Text As String
        Public Sub New(k As TK, t As String)
            Kind = k
            Text = t
        End Sub
    End Class

    Private ReadOnly DollarTag As New Regex("\G\$([A-Za-z_][A-Za-z0-9_]*)?\$")
    Private ReadOnly SimpleName As New Regex("^[A-Za-z_][A-Za-z0-9_]*$")

    Public Function QuoteIdent(s As String) As String
        Return """" & s.Replace("""", """""") & """"
    End Function

    ' paramNames (lower case, with their @) become $1, $2, ... for a parameterized statement.
    Public Function Translate(sql As String, describe As Func(Of String, List(Of (Name As String, Type As Type))), Optional paramNames As List(Of String) = Nothing) As Translation
        Dim res As New Translation()
        Dim toks = Tokenize(sql)
        If paramNames IsNot Nothing Then
            For Each t In toks
                Dim k = If(t.Kind = TK.Word, paramNames.IndexOf(t.Text.ToLowerInvariant()), -1)
                If k >= 0 Then t.Text = "$" & (k + 1)
            Next
        End If
        Dim out = Rewrite(toks, 0, toks.Count, res)
        res.Sql = If(out.IndexOf("union", StringComparison.OrdinalIgnoreCase) >= 0, FixUnions(out, describe), out)
        Return res
    End Function

    Private Function IsWordChar(c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c OrElse c = "$"c
    End Function

    Private Function Tokenize(s As String) As List(Of Tok)
        Dim toks As New List(Of Tok)
        Dim n = s.Length, i = 0
        While i < n
            Dim st = i, c = s(i), kind As TK
            If Char.IsWhiteSpace(c) Then
                While i < n AndAlso Char.IsWhiteSpace(s(i))
                    i += 1
                End While
                kind = TK.Ws
            ElseIf c = "-"c AndAlso i + 1 < n AndAlso s(i + 1) = "-"c Then
                While i < n AndAlso s(i) <> vbLf
                    i += 1
                End While
                kind = TK.Comment
            ElseIf c = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
                Dim depth = 0
                While i < n
                    If s(i) = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
                        depth += 1
                        i += 2
                    ElseIf s(i) = "*"c AndAlso i + 1 < n AndAlso s(i + 1) = "/"c Then
                        depth -= 1
                        i += 2
                        If depth = 0 Then Exit While
                    Else
                        i += 1
                    End If
                End While
                kind = TK.Comment
            ElseIf c = "'"c Then
                i = ScanQuoted(s, i, "'"c, False)
                kind = TK.Str
            ElseIf c = """"c Then
                i = ScanQuoted(s, i, """"c, False)
                kind = TK.QIdent
            ElseIf c = "["c AndAlso i + 1 < n AndAlso (Char.IsLetter(s(i + 1)) OrElse s(i + 1) = "_"c) AndAlso
                   s.IndexOf("]"c, i) > 0 AndAlso s.IndexOfAny({ControlChars.Cr, ControlChars.Lf}, i, s.IndexOf("]"c, i) - i) < 0 Then
                ' Only a name that starts with a letter or underscore and closes on the same line
                ' is taken, ending at the first ]; SQL Server also takes other characters in
                ' brackets and reads ]] inside as one ].
                i = s.IndexOf("]"c, i) + 1          ' [name]; array brackets ([], [1], ['a']) stay
                kind = TK.Bracket
            ElseIf c = "$"c AndAlso DollarTag.Match(s, i).Success Then
                Dim tag = DollarTag.Match(s, i).Value
                Dim close = s.IndexOf(tag, i + tag.Length, StringComparison.Ordinal)
                i = If(close < 0, n, close + tag.Length)
                kind = TK.Str
            ElseIf IsWordChar(c) Then
                While i < n AndAlso IsWordChar(s(i))
                    i += 1
                End While
                kind = TK.Word
                If i - st = 1 AndAlso (c = "E"c OrElse c = "e"c) AndAlso i < n AndAlso s(i) = "'"c Then
                    i = ScanQuoted(s, i, "'"c, True)    ' E'...' with backslash escapes
                    kind = TK.Str
                End If
            Else
                i += 1
                kind = TK.Punct
            End If
            toks.Add(New Tok(kind, s.Substring(st, i - st)))
        End While
        Return toks
    End Function

    ' Index just past the closing quote (doubled quotes stay inside).
    Private Function ScanQuoted(s As String, i As Integer, q As Char, backslash As Boolean) As Integer
        i += 1
        While i < s.Length
            If backslash AndAlso s(i) = "\"c Then
                i += 2
            ElseIf s(i) = q Then
                If i + 1 < s.Length AndAlso s(i + 1) = q Then
                    i += 2
                Else
                    Return i + 1
                End If
            Else
                i += 1
            End If
        End While
        Return s.Length
    End Function

    Private Function NextSig(toks As List(Of Tok), i As Integer, e As Integer) As Integer
        While i < e AndAlso (toks(i).Kind = TK.Ws OrElse toks(i).Kind = TK.Comment)
            i += 1
        End While
        Return i
    End Function

    Private Function Upper(toks As List(Of Tok), i As Integer, e As Integer) As String
        Return If(i < e AndAlso toks(i).Kind = TK.Word, toks(i).Text.ToUpperInvariant(), "")
    End Function

    Private Function IsPunct(toks As List(Of Tok), i As Integer, e As Integer, p As String) As Boolean
        Return i < e AndAlso toks(i).Kind = TK.Punct AndAlso toks(i).Text = p
    End Function

    ' A name as written: word, [bracketed] or "quoted" (Nothing for anything else).
    Private Function NameText(t As Tok) As String
        Select Case t.Kind
            Case TK.Word : Return t.Text
            Case TK.Bracket : Return t.Text.Substring(1, t.Text.Length - 2)
            Case TK.QIdent : Return t.Text.Substring(1, t.Text.Length - 2).Replace("""""", """")
        End Select
        Return Nothing
    End Function

    Private Function MatchParen(toks As List(Of Tok), open As Integer, e As Integer) As Integer
        Dim depth = 0
        For i = open To e - 1
            If toks(i).Kind <> TK.Punct Then Continue For
            If toks(i).Text = "(" Then depth += 1
            If toks(i).Text = ")" Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        Return -1
    End Function

    Private Function DepthZeroComma(toks As List(Of Tok), i As Integer, e As Integer) As Integer
        Dim depth = 0
        For j = i To e - 1
            If toks(j).Kind <> TK.Punct Then Continue For
            If toks(j).Text = "(" Then depth += 1
            If toks(j).Text = ")" Then depth -= 1
            If toks(j).Text = "," AndAlso depth = 0 Then Return j
        Next
        Return -1
    End Function

    Private Function Rewrite(toks As List(Of Tok), a As Integer, e As Integer, res As Translation) As String
        Dim sb As New StringBuilder()
        Dim stmtStart = True
        Dim i = a
        While i < e
            Dim t = toks(i)
            If t.Kind = TK.Ws OrElse t.Kind = TK.Comment Then
                sb.Append(t.Text)
                i += 1
                Continue While
            End If
            Dim up = Upper(toks, i, e)
            Dim atStart = stmtStart
            stmtStart = False

            ' USE db -> switch the search path (more statements may follow without a semicolon)
            If atStart AndAlso up = "USE" Then
                Dim j = NextSig(toks, i + 1, e)
                If j < e AndAlso NameText(toks(j)) IsNot Nothing Then
                    Dim db = NameText(toks(j))
                    ' No database is looked up here: SQL Server fails on a USE of a database that
                    ' does not exist, while this only sets the PostgreSQL search path, which
                    ' accepts any schema name.
                    sb.Append("SET search_path TO " & QuoteIdent(db.ToLowerInvariant()) & ", tsql;")
                    res.UsedDb = db
                    stmtStart = True
                    i = j + 1
                    Continue While
                End If
            End If

            ' CREATE DATABASE x [ON PRIMARY (...) LOG ON (...)] -> CREATE SCHEMA x
            If up = "CREATE" Then
                Dim j = NextSig(toks, i + 1, e)
                Dim k = NextSig(toks, j + 1, e)
                If Upper(toks, j, e) = "DATABASE" AndAlso k < e AndAlso NameText(toks(k)) IsNot Nothing Then
                    ' The database becomes a schema, and the file specifications (ON, PRIMARY,
                    ' LOG, commas and parenthesised lists) are read past and dropped, where SQL
                    ' Server creates the database with those files; any other option ends the
                    ' skipping and stays in the output.
                    sb.Append("CREATE SCHEMA " & QuoteIdent(NameText(toks(k)).ToLowerInvariant()) & ";")
                    Dim m = k + 1
                    Do
                        Dim p = NextSig(toks, m, e)
                        Dim w = Upper(toks, p, e)
                        If w = "ON" OrElse w = "PRIMARY" OrElse w = "LOG" OrElse IsPunct(toks, p, e, ",") Then
                            m = p + 1
                        ElseIf IsPunct(toks, p, e, "(") AndAlso MatchParen(toks, p, e) > 0 Then
                            m = MatchParen(toks, p, e) + 1
                        Else
                            Exit Do
                        End If
                    Loop
                    stmtStart = True
                    i = m
                    Continue While
                End If
            End If

            ' CONVERT(type, expr [, style]) -> CAST(expr AS type)
            If up = "CONVERT" Then
                Dim j = NextSig(toks, i + 1, e)
                If IsPunct(toks, j, e, "(") Then
                    Dim close = MatchParen(toks, j, e)
                    Dim comma = If(close > 0, DepthZeroComma(toks, j + 1, close), -1)
                    If comma > 0 Then
                        Dim comma2 = DepthZeroComma(toks, comma + 1, close)
                        Dim typeText = Rewrite(toks, j + 1, comma, res).Trim()
                        ' A third argument, the style, is dropped because the expression stops at
                        ' the second comma, so CONVERT(varchar, d, 103) becomes CAST(d AS varchar)
                        ' with no style applied, where SQL Server formats by it.
                        Dim expr = Rewrite(toks, comma + 1, If(comma2 > 0, comma2, close), res).Trim()
                        sb.Append("CAST(" & expr & " AS " & typeText & ")")
                        i = close + 1
                        Continue While
                    End If
                End If
            End If

            ' db.dbo.t -> db.t
            Dim name = NameText(t)
            If name IsNot Nothing AndAlso t.Kind <> TK.QIdent AndAlso name.ToLowerInvariant() = "dbo" AndAlso IsPunct(toks, i + 1, e, ".") Then
                ' An unquoted dbo followed by a dot is dropped with the dot, so dbo.t becomes t
                ' and db.dbo.t becomes db.t, table t in schema db, where SQL Server looks the name
                ' up in the dbo schema.
                i += 2
                Continue While
            End If
            ' [x] -> x
            If t.Kind = TK.Bracket Then
                sb.Append(If(SimpleName.IsMatch(name), name, QuoteIdent(name.ToLowerInvariant())))
                i += 1
                Continue While
            End If
            ' db..t -> db.t
            If IsPunct(toks, i, e, ".") AndAlso IsPunct(toks, i + 1, e, ".") Then
                sb.Append(".")
                i += 2
                Continue While
            End If
            If IsPunct(toks, i, e, ";") Then stmtStart = True
            sb.Append(t.Text)
            i += 1
        End While
        Return sb.ToString()
    End Function

    ' SQL Server reads '' as 0 beside a number in a UNION; PostgreSQL needs the 0. And an
    ' ORDER BY name that the first branch gives twice is ambiguous to PostgreSQL: it becomes
    ' the position of the first. Both need the first branch's columns, asked of PostgreSQL.
    Private Function FixUnions(sql As String, describe As Func(Of String, List(Of (Name As String, Type As Type)))) As String
        Dim toks = Tokenize(sql)
        Dim start = 0
        For i = 0 To toks.Count
            If i = toks.Count OrElse (toks(i).Kind = TK.Punct AndAlso toks(i).Text = ";") Then
                FixStatement(toks, start, i, describe)
                start = i + 1
            End If
        Next
        Dim sb As New StringBuilder()
        For Each t In toks
            sb.Append(t.Text)
        Next
        Return sb.ToString()
    End Function

    Private Sub FixStatement(toks As List(Of Tok), a As Integer, e As Integer, describe As Func(Of String, List(Of (Name As String, Type As Type))))
        Dim unions As New List(Of Integer)
        Dim orderBy = -1
        Dim depth = 0
        For i = a To e - 1
            If toks(i).Kind = TK.Punct AndAlso toks(i).Text = "(" Then depth += 1
            If toks(i).Kind = TK.Punct AndAlso toks(i).Text = ")" Then depth -= 1
            If depth <> 0 Then Continue For
            Dim w = Upper(toks, i, e)
            If w = "UNION" Then unions.Add(i)
            If w = "ORDER" AndAlso unions.Count > 0 AndAlso Upper(toks, NextSig(toks, i + 1, e), e) = "BY" Then orderBy = NextSig(toks, i + 1, e) + 1
        Next
        If unions.Count = 0 Then Return

        ' '' items in the select lists of the later branches, with their column positions
        Dim blanks As New List(Of (Pos As Integer, Col As Integer))
        For u = 0 To unions.Count - 1
            Dim brEnd = If(u + 1 < unions.Count, unions(u + 1), e)
            Dim p = NextSig(toks, unions(u) + 1, brEnd)
            If Upper(toks, p, brEnd) = "ALL" OrElse Upper(toks, p, brEnd) = "DISTINCT" Then p = NextSig(toks, p + 1, brEnd)
            If Upper(toks, p, brEnd) <> "SELECT" Then Continue For
            Dim col = 0
            Dim item As New List(Of Integer)
            depth = 0
            For q = p + 1 To brEnd
                Dim w = Upper(toks, q, brEnd)
                Dim endItem = q = brEnd OrElse (depth = 0 AndAlso (w = "FROM" OrElse w = "WHERE" OrElse w = "ORDER" OrElse w = "GROUP"))
                If endItem OrElse (depth = 0 AndAlso IsPunct(toks, q, brEnd, ",")) Then
                    If item.Count > 0 AndAlso toks(item(0)).Kind = TK.Str AndAlso toks(item(0)).Text = "''" AndAlso
                       (item.Count = 1 OrElse (item.Count = 2 AndAlso toks(item(1)).Kind = TK.Word) OrElse
                        (item.Count = 3 AndAlso Upper(toks, item(1), brEnd) = "AS")) Then blanks.Add((item(0), col))
                    If endItem Then Exit For
                    col += 1
                    item.Clear()
                    Continue For
                End If
                If toks(q).Kind = TK.Ws OrElse toks(q).Kind = TK.Comment Then Continue For
                If IsPunct(toks, q, brEnd, "(") Then depth += 1
                If IsPunct(toks, q, brEnd, ")") Then depth -= 1
                item.Add(q)
            Next
        Next
        If blanks.Count = 0 AndAlso orderBy < 0 Then Return

        Dim first As New StringBuilder()
        For i = a To unions(0) - 1
            first.Append(toks(i).Text)
        Next
        Dim cols = describe(first.ToString())
        If cols Is Nothing Then Return
        For Each b In blanks
            If b.Col < cols.Count AndAlso IsNumber(cols(b.Col).Type) Then toks(b.Pos).Text = "0"
        Next
        If orderBy < 0 Then Return
        Dim s = orderBy
        Do
            Dim c = DepthZeroComma(toks, s, e)
            Dim itemEnd = If(c < 0, e, c)
            Dim p = NextSig(toks, s, itemEnd)
            Dim after = NextSig(toks, p + 1, itemEnd)
            Dim w = Upper(toks, after, itemEnd)
            If p < itemEnd AndAlso toks(p).Kind = TK.Word AndAlso (after = itemEnd OrElse w = "ASC" OrElse w = "DESC") Then
                Dim nm = toks(p).Text.ToLowerInvariant()
                Dim hits = cols.FindAll(Function(x) x.Name = nm).Count
                If hits > 1 Then toks(p).Text = (cols.FindIndex(Function(x) x.Name = nm) + 1).ToString()
            End If
            If c < 0 Then Exit Do
            s = c + 1
        Loop
    End Sub

    Private Function IsNumber(t As Type) As Boolean
        Return t Is GetType(Short) OrElse t Is GetType(Integer) OrElse t Is GetType(Long) OrElse
               t Is GetType(Decimal) OrElse t Is GetType(Double) OrElse t Is GetType(Single)
    End Function
End Module
