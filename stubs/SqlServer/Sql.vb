' Stand-in for Microsoft SQL Server: T-SQL tokens, statement splitting and the rewrites for SQLite.
Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Batches are tokenized, cut into statements by keyword heuristics and rewritten as text for
''' SQLite, where SQL Server parses full T-SQL; constructs the rewrite does not know reach SQLite
''' unchanged.
''' </summary>
Public Enum TokKind
    Space
    Comment
    Str
    NStr
    Ident
    Word
    Num
    Op
End Enum

Public Class Token
    Public Kind As TokKind
    Public Text As String

    Public Sub New(kind As TokKind, text As String)
        Me.Kind = kind : Me.Text = text
    End Sub

    Public Function IsSig() As Boolean
        Return Kind <> TokKind.Space AndAlso Kind <> TokKind.Comment AndAlso Text <> ""
    End Function

    Public Function Up() As String
        Return If(Kind = TokKind.Word, Text.ToUpperInvariant(), "")
    End Function

    Public Function IsName(name As String) As Boolean
        Return (Kind = TokKind.Word OrElse Kind = TokKind.Ident) AndAlso String.Equals(Sql.Unquote(Me), name, StringComparison.OrdinalIgnoreCase)
    End Function
End Class

Public Module Sql
    Private ReadOnly Keywords As New HashSet(Of String) From {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "USE", "PRINT", "RAISERROR", "BEGIN", "COMMIT", "ROLLBACK", "BACKUP", "SET", "DECLARE", "IF", "WHILE", "EXEC", "EXECUTE", "TRUNCATE", "RETURN", "GRANT"}
    Private ReadOnly StringFunctions As New HashSet(Of String) From {"QUOTENAME", "LEFT", "__SS_LEFT", "RIGHT", "REVERSE", "LTRIM", "RTRIM", "SUBSTRING", "REPLACE", "UPPER", "LOWER", "DB_NAME", "CHAR", "NCHAR", "SPACE", "STR"}
    Private ReadOnly Catalog As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"sys.databases", "__ss_sys_databases"}, {"sys.database_files", "__ss_sys_database_files"},
        {"INFORMATION_SCHEMA.TABLES", "__ss_is_tables"}, {"INFORMATION_SCHEMA.COLUMNS", "__ss_is_columns"}, {"INFORMATION_SCHEMA.VIEWS", "__ss_is_views"}}

    Public Function Tokenize(s As String) As List(Of Token)
        Dim toks As New List(Of Token)
        Dim n = s.Length, i = 0
        While i < n
            Dim c = s(i), st = i
            Dim nx = If(i + 1 < n, s(i + 1), ControlChars.NullChar)
            Dim kind As TokKind
            If Char.IsWhiteSpace(c) Then
                kind = TokKind.Space
                While i < n AndAlso Char.IsWhiteSpace(s(i)) : i += 1 : End While
            ElseIf c = "-"c AndAlso nx = "-"c Then
                kind = TokKind.Comment
                While i < n AndAlso s(i) <> ControlChars.Lf AndAlso s(i) <> ControlChars.Cr : i += 1 : End While
            ElseIf c = "/"c AndAlso nx = "*"c Then
                kind = TokKind.Comment
                Dim depth = 1
                i += 2
                While i < n AndAlso depth > 0
                    If s(i) = "/"c AndAlso i + 1 < n AndAlso s(i + 1) = "*"c Then
                        depth += 1 : i += 2
                    ElseIf s(i) = "*"c AndAlso i + 1 < n AndAlso s(i + 1) = "/"c Then
                        depth -= 1 : i += 2
                    Else
                        i += 1
                    End If
                End While
            ElseIf c = "'"c Then
                kind = TokKind.Str : i = SkipQuoted(s, i, "'"c)
            ElseIf (c = "N"c OrElse c = "n"c) AndAlso nx = "'"c Then
                kind = TokKind.NStr : i = SkipQuoted(s, i + 1, "'"c)
            ElseIf c = "["c Then
                kind = TokKind.Ident : i = SkipQuoted(s, i, "]"c)
            ElseIf c = """"c Then
                kind = TokKind.Ident : i = SkipQuoted(s, i, """"c)
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                kind = TokKind.Word
                While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse "_@#$".IndexOf(s(i)) >= 0) : i += 1 : End While
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(nx)) Then
                kind = TokKind.Num
                While i < n AndAlso (Char.IsLetterOrDigit(s(i)) OrElse s(i) = "."c) : i += 1 : End While
            Else
                kind = TokKind.Op
                i += If(i + 1 < n AndAlso {"<>", "<=", ">=", "!=", "||", "!<", "!>"}.Contains(s.Substring(i, 2)), 2, 1)
            End If
            toks.Add(New Token(kind, s.Substring(st, i - st)))
        End While
        Return toks
    End Function

    Private Function SkipQuoted(s As String, start As Integer, close As Char) As Integer
        Dim i = start + 1
        While i < s.Length
            If s(i) = close Then
                If i + 1 < s.Length AndAlso s(i + 1) = close Then i += 2 : Continue While
                Return i + 1
            End If
            i += 1
        End While
        Return s.Length
    End Function

    ' The plain value of a name or string token: [x], "x", 'x', N'x' or x.
    Public Function Unquote(t As Token) As String
        Dim s = t.Text
        Select Case t.Kind
            Case TokKind.Ident
                Dim close = If(s(0) = "["c, "]", """")
                Return s.Substring(1, Math.Max(0, s.Length - 2)).Replace(close & close, close)
            Case TokKind.Str, TokKind.NStr
                If t.Kind = TokKind.NStr Then s = s.Substring(1)
                Return s.Substring(1, Math.Max(0, s.Length - 2)).Replace("''", "'")
        End Select
        Return s
    End Function

    Public Function Significant(toks As List(Of Token)) As List(Of Token)
        Return toks.Where(Function(t) t.IsSig()).ToList()
    End Function

    Public Function Literal(v As Object) As Token
        If TypeOf v Is DBNull Then Return New Token(TokKind.Word, "NULL")
        Return New Token(TokKind.Str, "'" & CStr(v).Replace("'", "''") & "'")
    End Function

    ' sp_executesql parameters become literals in the text.
    Public Sub Substitute(toks As List(Of Token), params As Dictionary(Of String, Object))
        For i = 0 To toks.Count - 1
            Dim v As Object = Nothing
            If toks(i).Kind = TokKind.Word AndAlso toks(i).Text.StartsWith("@") AndAlso params.TryGetValue(toks(i).Text, v) Then toks(i) = Literal(v)
        Next
    End Sub

    ' Statements end at ; or where a line starts with a statement keyword outside parentheses.
    Public Function SplitStatements(toks As List(Of Token)) As List(Of List(Of Token))
        Dim result As New List(Of List(Of Token))
        Dim cur As New List(Of Token)
        Dim depth = 0, lineStart = True
        For idx = 0 To toks.Count - 1
            Dim t = toks(idx)
            If t.Kind = TokKind.Space Then
                ' A keyword starts a new statement only after a line break, so two statements on
                ' one line need a semicolon here, which SQL Server does not require.
                If t.Text.IndexOfAny({ControlChars.Lf, ControlChars.Cr}) >= 0 Then lineStart = True
                cur.Add(t) : Continue For
            End If
            If t.Kind = TokKind.Comment Then cur.Add(t) : Continue For
            If t.Kind = TokKind.Op AndAlso t.Text = ";" AndAlso depth = 0 Then
                AddStatement(result, cur) : cur = New List(Of Token) : lineStart = False
                Continue For
            End If
            If t.Kind = TokKind.Op AndAlso t.Text = "(" Then depth += 1
            If t.Kind = TokKind.Op AndAlso t.Text = ")" Then depth = Math.Max(0, depth - 1)
            If lineStart AndAlso depth = 0 AndAlso Keywords.Contains(t.Up()) AndAlso cur.Any(Function(x) x.IsSig()) Then
                Dim nextWord = toks.Skip(idx + 1).FirstOrDefault(Function(x) x.IsSig())
                If Not Continues(Significant(cur), t.Up(), If(nextWord Is Nothing, "", nextWord.Up())) Then
                    AddStatement(result, cur) : cur = New List(Of Token)
                End If
            End If
            cur.Add(t) : lineStart = False
        Next
        AddStatement(result, cur)
        Return result
    End Function

    Private Sub AddStatement(result As List(Of List(Of Token)), cur As List(Of Token))
        Dim first = cur.FindIndex(Function(x) x.IsSig())
        If first < 0 Then Return
        Dim last = cur.FindLastIndex(Function(x) x.IsSig())
        result.Add(cur.GetRange(first, last - first + 1))
    End Sub

    Private Function Continues(sig As List(Of Token), kw As String, nextWord As String) As Boolean
        Dim first = sig(0).Up(), second = If(sig.Count > 1, sig(1).Up(), "")
        If {"AS", "UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(sig(sig.Count - 1).Up()) Then Return True
        Dim top As New List(Of String)
        Dim depth = 0
        For Each t In sig
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
            If depth = 0 AndAlso t.Kind = TokKind.Word Then top.Add(t.Up())
        Next
        Dim noDml = Not top.Skip(1).Any(Function(w) {"SELECT", "INSERT", "UPDATE", "DELETE"}.Contains(w))
        Select Case kw
            Case "SELECT"
                If first = "INSERT" AndAlso Not top.Contains("VALUES") AndAlso Not top.Contains("SELECT") Then Return True
                Return first = "WITH" AndAlso noDml
            Case "INSERT", "UPDATE", "DELETE"
                Return first = "WITH" AndAlso noDml
            Case "SET"
                Return (first = "UPDATE" AndAlso Not top.Contains("SET")) OrElse first = "ALTER"
            Case "DROP", "ALTER"
                Return first = "ALTER" AndAlso second = "TABLE" AndAlso (nextWord = "COLUMN" OrElse nextWord = "CONSTRAINT")
        End Select
        Return False
    End Function

    Public Function StatementText(toks As List(Of Token)) As String
        Return String.Concat(toks.Select(Function(t) t.Text))
    End Function

    ' Parts of a dotted name such as [db].[dbo].[t], unquoted.
    Public Function SplitName(name As String) As List(Of String)
        Dim parts As New List(Of String) From {""}
        For Each t In Tokenize(name)
            If t.Kind = TokKind.Op AndAlso t.Text = "." Then
                parts.Add("")
            ElseIf t.IsSig() Then
                parts(parts.Count - 1) &= Unquote(t)
            End If
        Next
        Return parts
    End Function

    ' T-SQL to SQLite: dbo. dropped, N'..', + joining strings, ISNULL, GETDATE(), LEFT, (max), TOP n and the
    ' catalog views (whose internal names are added to fills).
    Public Function Rewrite(source As List(Of Token), fills As List(Of String)) As String
        Dim t = source.Select(Function(x) New Token(x.Kind, x.Text)).ToList()
        Dim nextSig = Function(i As Integer) As Integer
                          For j = i + 1 To t.Count - 1
                              If t(j).IsSig() Then Return j
                          Next
                          Return -1
                      End Function
        Dim prevSig = Function(i As Integer) As Integer
                          For j = i - 1 To 0 Step -1
                              If t(j).IsSig() Then Return j
                          Next
                          Return -1
                      End Function
        Dim textAt = Function(i As Integer) If(i < 0, "", t(i).Text)
        Dim blank = Sub(i As Integer) t(i).Text = ""
        For i = 0 To t.Count - 1
            Dim tok = t(i)
            If Not tok.IsSig() Then Continue For
            If tok.Kind = TokKind.NStr Then tok.Kind = TokKind.Str : tok.Text = tok.Text.Substring(1)
            Dim nx = nextSig(i)
            If tok.IsName("dbo") AndAlso textAt(nx) = "." Then
                blank(i) : blank(nx)
                Continue For
            End If
            If (tok.IsName("sys") OrElse tok.IsName("INFORMATION_SCHEMA")) AndAlso textAt(nx) = "." AndAlso nextSig(nx) >= 0 Then
                Dim nn = nextSig(nx)
                Dim internal As String = Nothing
                ' Only the five views in Catalog are mapped to internal tables, whose names go
                ' into fills; other sys and INFORMATION_SCHEMA views reach SQLite unchanged and
                ' fail there.
                If Catalog.TryGetValue(Unquote(tok) & "." & Unquote(t(nn)), internal) Then
                    Dim p = prevSig(i)
                    If textAt(p) = "." AndAlso prevSig(p) >= 0 Then blank(prevSig(p)) : blank(p)
                    blank(i) : blank(nx)
                    t(nn) = New Token(TokKind.Word, internal)
                    If Not fills.Contains(internal) Then fills.Add(internal)
                    Continue For
                End If
            End If
            If tok.Kind = TokKind.Word AndAlso textAt(nx) = "(" Then
                Select Case tok.Up()
                    Case "ISNULL" : tok.Text = "ifnull"
                    Case "LEFT" : tok.Text = "__ss_left"
                    ' GETDATE() becomes SQLite's local datetime text, a string without fractional
                    ' seconds rather than a SQL Server datetime value.
                    Case "GETDATE"
                        If textAt(nextSig(nx)) = ")" Then
                            blank(nextSig(nx)) : blank(nx)
                            tok.Text = "datetime('now','localtime')"
                        End If
                End Select
            End If
            If tok.Kind = TokKind.Op AndAlso tok.Text = "(" AndAlso nx >= 0 AndAlso t(nx).Up() = "MAX" AndAlso textAt(nextSig(nx)) = ")" Then
                Dim p = prevSig(i)
                ' SQLite does not accept (max) after a type name, so -1 is written instead; SQLite
                ' ignores declared lengths, so sizes such as (50) are not enforced either, unlike
                ' SQL Server.
                If p >= 0 AndAlso (t(p).Kind = TokKind.Word OrElse t(p).Kind = TokKind.Ident) Then t(nx).Text = "-1"
            End If
        Next
        ' TOP n, when the statement is a single plain SELECT.
        Dim sigIdx = Enumerable.Range(0, t.Count).Where(Function(i) t(i).IsSig()).ToList()
        Dim limit As String = Nothing
        ' TOP becomes LIMIT only in a statement whose one SELECT comes first, so SELECT DISTINCT
        ' TOP (3) a FROM t ends as SELECT DISTINCT a FROM t LIMIT 3; TOP with PERCENT or WITH
        ' TIES, or in UPDATE, DELETE or subqueries, is left and fails in SQLite.
        If sigIdx.Count > 3 AndAlso t(sigIdx(0)).Up() = "SELECT" AndAlso sigIdx.Where(Function(i) t(i).Up() = "SELECT").Count() = 1 Then
            Dim k = If(t(sigIdx(1)).Up() = "DISTINCT", 2, 1)
            If k + 2 < sigIdx.Count AndAlso t(sigIdx(k)).Up() = "TOP" Then
                Dim a = t(sigIdx(k + 1)), b = t(sigIdx(k + 2))
                If a.Kind = TokKind.Num AndAlso b.Up() <> "PERCENT" AndAlso b.Up() <> "WITH" Then
                    limit = a.Text : blank(sigIdx(k)) : blank(sigIdx(k + 1))
                ElseIf a.Text = "(" AndAlso b.Kind = TokKind.Num AndAlso k + 4 < sigIdx.Count AndAlso t(sigIdx(k + 3)).Text = ")" AndAlso t(sigIdx(k + 4)).Up() <> "PERCENT" AndAlso t(sigIdx(k + 4)).Up() <> "WITH" Then
                    limit = b.Text
                    For j = k To k + 3 : blank(sigIdx(j)) : Next
                End If
            End If
        End If
        ' + between strings becomes ||.
        Dim isStringFunction = Function(i As Integer) i >= 0 AndAlso t(i).Kind = TokKind.Word AndAlso StringFunctions.Contains(t(i).Up())
        ' + is read as concatenation from neighbouring tokens only, not from types as in SQL
        ' Server: a string literal, a listed string function or an adjacent || makes it ||, so two
        ' string columns joined with + are added as numbers in SQLite.
        For i = 0 To t.Count - 1
            If t(i).Kind <> TokKind.Op OrElse t(i).Text <> "+" Then Continue For
            Dim p = prevSig(i), nx = nextSig(i)
            If p < 0 OrElse nx < 0 Then Continue For
            Dim operandStart = p
            Dim stringy = t(p).Kind = TokKind.Str
            If t(p).Text = ")" Then
                Dim depth = 0, q = p
                For q = p To 0 Step -1
                    If t(q).Text = ")" Then depth += 1
                    If t(q).Text = "(" Then depth -= 1
                    If depth = 0 Then Exit For
                Next
                operandStart = Math.Max(q, 0)
                If isStringFunction(prevSig(operandStart)) Then
                    stringy = True : operandStart = prevSig(operandStart)
                End If
            End If
            If textAt(prevSig(operandStart)) = "||" Then stringy = True
            If t(nx).Kind = TokKind.Str OrElse (isStringFunction(nx) AndAlso textAt(nextSig(nx)) = "(") Then stringy = True
            If stringy Then t(i).Text = "||"
        Next
        Dim sql = StatementText(t)
        If limit IsNot Nothing Then sql &= " LIMIT " & limit
        Return sql
    End Function
End Module
