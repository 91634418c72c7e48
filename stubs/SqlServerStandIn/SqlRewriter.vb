' Part of the stand-in for SQL Server (see Program.vb): rewrites the SQL Server forms that the
' program's SQL uses into PostgreSQL's. Nothing inside string literals is rewritten.
Imports System.Text.RegularExpressions

Public Class SqlRewriter
    Private Class Tok
        Public Text As String
        Public Kind As Char   ' w word, s string, q quoted name, p punctuation, b blank or comment
        Public Sub New(ByVal text As String, ByVal kind As Char)
            Me.Text = text
            Me.Kind = kind
        End Sub
        Public Function Is_(ByVal word As String) As Boolean
            Return String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Private Shared ReadOnly Lexer As New Regex(
        "(?<b>\s+|--[^\n]*|/\*.*?\*/)|(?<s>N?'(?:[^']|'')*')|(?<q>\[[^\]]*\]|""[^""]*"")|(?<w>[\w@#$]+)|(?<p><=|>=|<>|!=|.)",
        RegexOptions.Singleline)

    Private Shared Function Lex(ByVal sql As String) As List(Of Tok)
        Dim list As New List(Of Tok)
        For Each m As Match In Lexer.Matches(sql)
            For Each k As String In {"b", "s", "q", "w", "p"}
                If m.Groups(k).Success Then list.Add(New Tok(m.Value, k(0))) : Exit For
            Next
        Next
        Return list
    End Function

    ''' <summary>Names in the statement as it spells them, lower case to spelling; a name after AS wins.</summary>
    Public Shared Function Spellings(ByVal sql As String) As Dictionary(Of String, String)
        Dim map As New Dictionary(Of String, String)
        Dim toks As List(Of Tok) = Lex(sql).Where(Function(t) t.Kind <> "b"c).ToList()
        For i As Integer = 0 To toks.Count - 1
            If toks(i).Kind <> "w"c Then Continue For
            Dim key As String = toks(i).Text.ToLowerInvariant()
            If Not map.ContainsKey(key) OrElse (i > 0 AndAlso toks(i - 1).Is_("AS")) Then map(key) = toks(i).Text
        Next
        Return map
    End Function

    Public Shared Function Rewrite(ByVal sql As String) As String
        Dim toks As List(Of Tok) = Lex(sql)
        Dim fn As Boolean = IsCreateFunction(toks)
        For Each t As Tok In toks
            If t.Kind = "s"c AndAlso t.Text.StartsWith("N") Then t.Text = t.Text.Substring(1)
            If t.Kind = "q"c AndAlso t.Text.StartsWith("[") Then t.Text = """" & t.Text.Substring(1, t.Text.Length - 2) & """"
            ' A global temp table name such as ##Tmp becomes a quoted name for an ordinary
            ' PostgreSQL table, so every connection sees it and it stays until it is dropped. SQL
            ' Server drops a global temp table once the session that made it ends and no other
            ' session is using it.
            If t.Kind = "w"c AndAlso t.Text.StartsWith("##") Then t.Text = """" & t.Text & """" : t.Kind = "q"c
            ' A column declared as datetime becomes timestamp, which keeps microseconds, whereas
            ' SQL Server's datetime rounds to steps of about 3 ms.
            If t.Is_("datetime") Then t.Text = "timestamp"
            If t.Is_("nvarchar") Then t.Text = "varchar"
            If t.Is_("ntext") Then t.Text = "text"
            If fn AndAlso t.Kind = "w"c AndAlso t.Text.StartsWith("@") Then t.Text = t.Text.Substring(1)
        Next
        For Each t As Tok In toks
            If t.Kind = "b"c Then t.Text = If(t.Text.Contains(vbLf), vbLf, " ")
        Next
        Dim i As Integer = 0
        While i < toks.Count
            Dim t As Tok = toks(i)
            If t.Is_("CONVERT") AndAlso NextSig(toks, i) >= 0 AndAlso toks(NextSig(toks, i)).Text = "(" Then
                Dim open As Integer = NextSig(toks, i)
                Dim comma As Integer = FindAtDepth(toks, open + 1, ",")
                Dim close As Integer = FindAtDepth(toks, open + 1, ")")
                Dim typ As List(Of Tok) = toks.GetRange(open + 1, comma - open - 1)
                Dim expr As List(Of Tok) = toks.GetRange(comma + 1, close - comma - 1)
                Dim repl As New List(Of Tok) From {New Tok("CAST", "w"c), New Tok("(", "p"c)}
                repl.AddRange(expr)
                repl.Add(New Tok(" AS ", "b"c))
                repl.AddRange(typ)
                repl.Add(New Tok(")", "p"c))
                toks.RemoveRange(i, close - i + 1)
                toks.InsertRange(i, repl)
            ElseIf t.Is_("CHAR") AndAlso NextSig(toks, i) >= 0 AndAlso toks(NextSig(toks, i)).Text = "(" AndAlso PrevSig(toks, i) >= 0 AndAlso toks(PrevSig(toks, i)).Kind = "p"c Then
                t.Text = "CHR"
            ElseIf t.Is_("TOP") AndAlso PrevSig(toks, i) >= 0 AndAlso (toks(PrevSig(toks, i)).Is_("SELECT") OrElse toks(PrevSig(toks, i)).Is_("DISTINCT")) Then
                Dim n As Integer = NextSig(toks, i)
                Dim limit As String = toks(n).Text
                toks.RemoveRange(i, n - i + 1)
                Dim endAt As Integer = FindAtDepth(toks, i, ")")
                If endAt < 0 Then endAt = FindAtDepth(toks, i, ";")
                If endAt < 0 Then endAt = toks.Count
                toks.Insert(endAt, New Tok(" LIMIT " & limit & " ", "b"c))
            ElseIf t.Is_("WITH") AndAlso NextSig(toks, i) >= 0 AndAlso toks(NextSig(toks, i)).Is_("ROLLUP") Then
                Dim by As Integer = PrevSig(toks, i)
                Dim depth As Integer = 0
                While Not (depth = 0 AndAlso toks(by).Is_("BY"))
                    If toks(by).Text = ")" Then depth += 1
                    If toks(by).Text = "(" Then depth -= 1
                    by -= 1
                End While
                toks.RemoveRange(i, NextSig(toks, i) - i + 1)
                toks.Insert(i, New Tok(")", "p"c))
                toks.Insert(by + 1, New Tok(" ROLLUP(", "p"c))
            ElseIf t.Is_("WITHIN") AndAlso NextSig(toks, i) >= 0 AndAlso toks(NextSig(toks, i)).Is_("GROUP") Then
                ' STRING_AGG(x, sep) WITHIN GROUP (ORDER BY y) -> STRING_AGG(x, sep ORDER BY y)
                Dim aggClose As Integer = PrevSig(toks, i)
                Dim open As Integer = NextSig(toks, NextSig(toks, i))
                Dim close As Integer = FindAtDepth(toks, open + 1, ")")
                Dim order As List(Of Tok) = toks.GetRange(open + 1, close - open - 1)
                toks.RemoveRange(i, close - i + 1)
                order.Insert(0, New Tok(" ", "b"c))
                toks.InsertRange(aggClose, order)
            End If
            i += 1
        End While
        Dim text As String = String.Concat(toks.Select(Function(x) x.Text))
        If fn Then text = RewriteFunction(text)
        Return text
    End Function

    Private Shared Function IsCreateFunction(ByVal toks As List(Of Tok)) As Boolean
        Dim sig As List(Of Tok) = toks.Where(Function(t) t.Kind <> "b"c).Take(2).ToList()
        Return sig.Count = 2 AndAlso sig(0).Is_("CREATE") AndAlso sig(1).Is_("FUNCTION")
    End Function

    ''' <summary>
    ''' CREATE FUNCTION name(args) RETURNS type AS BEGIN RETURN (query) END, the one plain form
    ''' the schema uses, becomes a PostgreSQL SQL function.
    ''' </summary>
    Private Shared Function RewriteFunction(ByVal text As String) As String
        Dim m As Match = Regex.Match(text, "^\s*CREATE\s+FUNCTION\s+(?<head>.*?\bRETURNS\s+[\w\s\(\),]+?)\s+AS\s+BEGIN\s+RETURN\s*(?<body>.*)\bEND\s*;?\s*$", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        If Not m.Success Then Return text
        Return "CREATE OR REPLACE FUNCTION " & m.Groups("head").Value & " AS $fn$ SELECT " & m.Groups("body").Value.Trim() & " $fn$ LANGUAGE sql STABLE"
    End Function

    Private Shared Function NextSig(ByVal toks As List(Of Tok), ByVal i As Integer) As Integer
        For j As Integer = i + 1 To toks.Count - 1
            If toks(j).Kind <> "b"c Then Return j
        Next
        Return -1
    End Function

    Private Shared Function PrevSig(ByVal toks As List(Of Tok), ByVal i As Integer) As Integer
        For j As Integer = i - 1 To 0 Step -1
            If toks(j).Kind <> "b"c Then Return j
        Next
        Return -1
    End Function

    ''' <summary>The first token with that text at the depth where the search starts, -1 when the depth closes first or none.</summary>
    Private Shared Function FindAtDepth(ByVal toks As List(Of Tok), ByVal start As Integer, ByVal text As String) As Integer
        Dim depth As Integer = 0
        For j As Integer = start To toks.Count - 1
            If depth = 0 AndAlso toks(j).Text = text Then Return j
            If toks(j).Text = "(" OrElse toks(j).Text.EndsWith("ROLLUP(") Then depth += 1
            If toks(j).Text = ")" Then
                depth -= 1
                If depth < 0 Then Return -1
            End If
        Next
        Return -1
    End Function

    ''' <summary>A script split into batches on lines that hold only GO.</summary>
    Public Shared Function SplitBatches(ByVal script As String) As List(Of String)
        ' Only a line holding GO alone splits a batch. sqlcmd also takes GO followed by a count,
        ' which runs the batch that many times, but here such a line stays inside the batch.
        ' Batches that hold only blanks or comments are dropped.
        Return Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase) _
            .Where(Function(b) Lex(b).Any(Function(t) t.Kind <> "b"c)).ToList()
    End Function
End Class
