' Stand-in for Microsoft SQL Server: runs T-SQL batches for one connection on SQLite files (one per
' database), with the statements, catalog views and functions the project uses.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class ServerError
    Inherits Exception
    Public Number, Cls As Integer

    Public Sub New(number As Integer, cls As Integer, message As String)
        MyBase.New(message)
        Me.Number = number : Me.Cls = cls
    End Sub
End Class

Public Class Engine
    <ThreadStatic> Public Shared Current As Engine
    Private Const Hidden As String = " AND name NOT LIKE 'sqlite\_%' ESCAPE '\' AND name NOT LIKE '\_\_ss\_%' ESCAPE '\'"
    Private ReadOnly LoginDb As String
    Public Db As String
    Private ReadOnly Conns As New Dictionary(Of String, SqliteConnection)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly TranConns As New List(Of SqliteConnection)
    Private TranCount As Integer
    Private Descriptor As Byte()
    Private Out As Reply

    Public Sub New(db As String)
        LoginDb = db : Me.Db = db
    End Sub

    Public Shared Function FileOf(name As String) As String
        Return Path.Combine(Program.DataFolder, name & ".mdf")
    End Function

    ' The databases: one per .mdf file, master first.
    Public Shared Function Databases() As List(Of String)
        Return Directory.GetFiles(Program.DataFolder).
            Where(Function(f) f.EndsWith(".mdf", StringComparison.OrdinalIgnoreCase)).
            Select(Function(f) Path.GetFileNameWithoutExtension(f)).
            OrderBy(Function(n) If(n.Equals("master", StringComparison.OrdinalIgnoreCase), "", n.ToLowerInvariant())).ToList()
    End Function

    Public Shared Function FindDatabase(name As String) As String
        Return Databases().FirstOrDefault(Function(n) n.Equals(name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Shared Function Open(name As String) As SqliteConnection
        Dim c As New SqliteConnection("Data Source=" & FileOf(name) & ";Default Timeout=30")
        c.Open()
        Return c
    End Function

    Public Shared Sub CreateDatabase(name As String)
        Using c = Open(name)
            ' New databases always get compatibility level 150 here, unlike SQL Server, which
            ' copies the level of its model database.
            SetSetting(c, "compatibility_level", 150)
        End Using
    End Sub

    Private Function Conn(name As String) As SqliteConnection
        Dim c As SqliteConnection = Nothing
        If Not Conns.TryGetValue(name, c) Then
            c = Open(name)
            Conns(name) = c
        End If
        Return c
    End Function

    Private Shared Function Command(c As SqliteConnection, sql As String, args As Object()) As SqliteCommand
        Dim cmd = c.CreateCommand()
        cmd.CommandText = sql
        For i = 0 To args.Length - 1
            cmd.Parameters.AddWithValue("@p" & i, args(i))
        Next
        Return cmd
    End Function

    Private Shared Sub Exec(c As SqliteConnection, sql As String, ParamArray args As Object())
        Using cmd = Command(c, sql, args)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Function Scalar(c As SqliteConnection, sql As String, ParamArray args As Object()) As Object
        Using cmd = Command(c, sql, args)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Shared Sub SetSetting(c As SqliteConnection, key As String, value As Object)
        Exec(c, "CREATE TABLE IF NOT EXISTS __ss_settings (name TEXT PRIMARY KEY, value)")
        Exec(c, "INSERT OR REPLACE INTO __ss_settings VALUES (@p0, @p1)", key, value)
    End Sub

    Private Shared Function Setting(c As SqliteConnection, key As String, def As Object) As Object
        If CLng(Scalar(c, "SELECT count(*) FROM sqlite_master WHERE name = '__ss_settings'")) = 0 Then Return def
        Dim v = Scalar(c, "SELECT value FROM __ss_settings WHERE name = @p0", key)
        Return If(v Is Nothing OrElse TypeOf v Is DBNull, def, v)
    End Function

    Private Sub EnsureTran(c As SqliteConnection)
        If TranCount > 0 AndAlso Not TranConns.Contains(c) Then
            Exec(c, "BEGIN")
            TranConns.Add(c)
        End If
    End Sub

    Private Sub EndTran(sql As String)
        Dim cs = TranConns.ToList()
        TranConns.Clear()
        For Each c In cs
            Exec(c, sql)
        Next
    End Sub

    Public Function BeginTran(out As Reply) As Boolean
        TranCount += 1
        If TranCount = 1 Then
            Descriptor = Session.NewDescriptor()
            out.EnvChangeBytes(8, Descriptor, {})
        End If
        Return True
    End Function

    Public Function CommitTran(out As Reply) As Boolean
        If TranCount = 0 Then
            out.Message(True, 3902, 16, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            Return False
        End If
        TranCount -= 1
        If TranCount = 0 Then
            EndTran("COMMIT")
            out.EnvChangeBytes(9, {}, Descriptor)
        End If
        Return True
    End Function

    Public Function RollbackTran(out As Reply) As Boolean
        If TranCount = 0 Then
            out.Message(True, 3903, 16, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
            Return False
        End If
        TranCount = 0
        EndTran("ROLLBACK")
        out.EnvChangeBytes(10, {}, Descriptor)
        Return True
    End Function

    ' A pooled connection re-opened: back to the login database, no transaction.
    Public Sub Reset()
        TranCount = 0
        EndTran("ROLLBACK")
        Db = LoginDb
    End Sub

    Public Sub Close()
        For Each c In Conns.Values
            c.Close()
        Next
        Conns.Clear()
    End Sub

    ' Runs a batch; on the first error it stops. Returns False after an error.
    Public Function RunBatch(batch As String, params As Dictionary(Of String, Object), out As Reply) As Boolean
        Current = Me
        Me.Out = out
        Dim toks = Sql.Tokenize(batch)
        If params IsNot Nothing Then Sql.Substitute(toks, params)
        Dim stmts = Sql.SplitStatements(toks)
        Dim inProc = If(out.InProc, 1, 0)
        If stmts.Count = 0 Then out.Done(inProc, 0, 0)
        For i = 0 To stmts.Count - 1
            If out.IsCancelled() Then Throw New CancelledException
            Dim more = If(i < stmts.Count - 1, 1, inProc)
            Dim number = 50000, cls = 16
            Dim message As String
            Try
                RunStatement(stmts(i), more)
                Continue For
            Catch ex As BatchError
                out.Done(2 Or inProc, 0, 0)
                Return False
            Catch ex As ServerError
                number = ex.Number : cls = ex.Cls : message = ex.Message
            Catch ex As SqliteException
                Dim detail = ex.Message
                ' SQLite's own message text is passed on with a "SQLite:" prefix, and only syntax
                ' errors get number 102. All other failures keep 50000, where SQL Server would
                ' send its own numbers.
                If detail.StartsWith("SQLite error") AndAlso detail.Contains(vbLf) Then detail = detail.Substring(detail.IndexOf(vbLf) + 1)
                If detail.Contains("syntax error") Then number = 102
                message = "SQLite: " & detail.Trim()
            Catch ex As Exception When Not TypeOf ex Is CancelledException AndAlso Not TypeOf ex Is IOException
                message = "The stand-in failed: " & ex.Message
            End Try
            ' Any error ends the whole batch in this stub. SQL Server ends only the failing
            ' statement for most severity 16 errors and runs the rest of the batch, unless
            ' XACT_ABORT is on.
            out.Message(True, number, cls, message)
            out.Done(2 Or inProc, 0, 0)
            Return False
        Next
        Return True
    End Function

    Private Shared Function Unsupported(toks As List(Of Token)) As ServerError
        Dim text = Sql.StatementText(toks)
        Dim line = text.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)(0)
        Return New ServerError(50000, 16, "Not supported by the stand-in: " & line)
    End Function

    Private Sub RunStatement(toks As List(Of Token), more As Integer)
        Dim sig = Sql.Significant(toks)
        Dim w0 = sig(0).Up(), w1 = If(sig.Count > 1, sig(1).Up(), "")
        Select Case w0
            Case "USE"
                If sig.Count <> 2 Then Throw Unsupported(toks)
                Dim name = Sql.Unquote(sig(1))
                Dim found = FindDatabase(name)
                If found Is Nothing Then Throw New ServerError(911, 16, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
                Dim old = Db
                Db = found
                Out.EnvChange(1, found, old)
                Out.Message(False, 5701, 0, "Changed database context to '" & found & "'.", 2)
            Case "PRINT"
                Dim v = Evaluate(toks.Skip(toks.IndexOf(sig(0)) + 1).ToList())(0)
                Out.Message(False, 0, 0, If(TypeOf v Is DBNull, "", ToText(v)))
            Case "RAISERROR"
                RaiseError(toks, sig)
            Case "BEGIN"
                If sig.Count > 3 OrElse (w1 <> "TRAN" AndAlso w1 <> "TRANSACTION") Then Throw Unsupported(toks)
                BeginTran(Out)
            Case "COMMIT", "ROLLBACK"
                If sig.Count > 3 OrElse (sig.Count > 1 AndAlso w1 <> "TRAN" AndAlso w1 <> "TRANSACTION" AndAlso w1 <> "WORK") Then Throw Unsupported(toks)
                Dim ok = If(w0 = "COMMIT", CommitTran(Out), RollbackTran(Out))
                If Not ok Then Throw New BatchError
            Case "SET"
                Dim isOption = sig.Count > 2 AndAlso sig.Skip(1).All(Function(t) t.Kind = TokKind.Word AndAlso Not t.Text.StartsWith("@") OrElse t.Text = ",") AndAlso
                    (sig.Last().Up() = "ON" OrElse sig.Last().Up() = "OFF")
                ' SET options that end in ON or OFF are accepted and ignored here. SET TRANSACTION
                ' is ignored the same way. In SQL Server, SET NOCOUNT ON drops the row counts from
                ' DONE tokens, but this stub still sends them.
                If Not isOption AndAlso w1 <> "TRANSACTION" Then Throw Unsupported(toks)
            Case "BACKUP"
                Backup(toks, sig)
            Case "CREATE"
                If w1 = "DATABASE" Then
                    If sig.Count <> 3 Then Throw Unsupported(toks)
                    Dim name = Sql.Unquote(sig(2))
                    If FindDatabase(name) IsNot Nothing Then Throw New ServerError(1801, 16, "Database '" & name & "' already exists. Choose a different database name.")
                    CreateDatabase(name)
                Else
                    RunSqlite(toks, sig, more) : Return
                End If
            Case "ALTER"
                Dim at = sig.FindLastIndex(Function(t) t.Up() = "ALTER")
                If w1 = "DATABASE" Then
                    AlterDatabase(toks, sig)
                ElseIf w1 = "TABLE" AndAlso at > 2 AndAlso at + 2 < sig.Count AndAlso sig(at + 1).Up() = "COLUMN" Then
                    AlterColumn(toks, sig, at)
                Else
                    RunSqlite(toks, sig, more) : Return
                End If
            Case "IF", "DECLARE", "EXEC", "EXECUTE", "WHILE", "GOTO", "RETURN", "MERGE", "ELSE", "END", "TRY", "CATCH", "THROW", "GRANT"
                ' In SQL Server these statements run as control-of-flow, variables, procedure
                ' calls and so on. This stub rejects each one with error 50000, which ends the
                ' batch.
                Throw Unsupported(toks)
            Case Else
                RunSqlite(toks, sig, more) : Return
        End Select
        Out.Done(more, 0, 0)
    End Sub

    ' Statements SQLite runs, after the rewrites; catalog views are filled first.
    Private Sub RunSqlite(toks As List(Of Token), sig As List(Of Token), more As Integer)
        Dim fills As New List(Of String)
        Dim text = Sql.Rewrite(toks, fills)
        Dim c = Conn(Db)
        EnsureTran(c)
        For Each f In fills
            Fill(c, f)
        Next
        Dim w0 = sig(0).Up()
        Using cmd = c.CreateCommand()
            cmd.CommandText = text
            Using r = cmd.ExecuteReader()
                If r.FieldCount > 0 Then
                    Dim rows As New List(Of Object())
                    While r.Read()
                        If Out.IsCancelled() Then Throw New CancelledException
                        Dim row(r.FieldCount - 1) As Object
                        For i = 0 To r.FieldCount - 1
                            row(i) = RawValue(r, i)
                        Next
                        rows.Add(row)
                    End While
                    Out.Results(Describe(r, rows), rows)
                    Out.Done(&H10 Or more, &HC1, rows.Count)
                    Return
                End If
                r.Close()
                Dim curCmd = If(w0 = "INSERT", &HC3, If(w0 = "DELETE", &HC4, If(w0 = "UPDATE", &HC5, 0)))
                If curCmd <> 0 Then Out.Done(&H10 Or more, curCmd, r.RecordsAffected) Else Out.Done(more, 0, 0)
            End Using
        End Using
        ' A view's definition is kept as it was written, for INFORMATION_SCHEMA.VIEWS.
        If w0 = "CREATE" AndAlso sig.Count > 1 AndAlso sig(1).Up() = "VIEW" Then
            Exec(c, "CREATE TABLE IF NOT EXISTS __ss_viewtext (sql TEXT PRIMARY KEY, original TEXT)")
            Exec(c, "INSERT OR REPLACE INTO __ss_viewtext VALUES (@p0, @p1)", text, Sql.StatementText(toks))
        End If
    End Sub

    ' A value as SQLite holds it: text stays text whatever the declared type.
    Private Shared Function RawValue(r As SqliteDataReader, i As Integer) As Object
        If r.IsDBNull(i) Then Return DBNull.Value
        Try
            Return r.GetString(i)
        Catch ex As InvalidCastException
        End Try
        Dim v = r.GetValue(i)
        If TypeOf v Is Boolean OrElse TypeOf v Is Long OrElse TypeOf v Is Double Then Return v
        If TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is SByte Then Return CLng(v)
        If TypeOf v Is Single OrElse TypeOf v Is Decimal Then Return CDbl(v)
        Return ToText(v)
    End Function

    Private Shared Function ToText(v As Object) As String
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return "0x" & BitConverter.ToString(CType(v, Byte())).Replace("-", "")
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

    ' Column types from the declared type, else from the values; values converted to match.
    Private Shared Function Describe(r As SqliteDataReader, rows As List(Of Object())) As List(Of Column)
        Dim cols As New List(Of Column)
        For i = 0 To r.FieldCount - 1
            Dim decl = BaseType(r.GetDataTypeName(i))
            Dim kind As String
            Select Case decl
                Case "bit" : kind = "bit"
                Case "int", "smallint", "tinyint", "integer" : kind = "int"
                Case "bigint" : kind = "bigint"
                ' SQL Server sends decimal, numeric, money and smallmoney columns as their own
                ' exact types. This stub sends them all as float, so for example 0.1 in a money
                ' column arrives as a double.
                Case "float", "real", "decimal", "numeric", "money", "smallmoney", "double" : kind = "float"
                Case "" : kind = ""
                Case Else : kind = "nvarchar"
            End Select
            Dim values = rows.Select(Function(row) row(i)).Where(Function(v) Not TypeOf v Is DBNull).ToList()
            Dim hasString = values.Any(Function(v) TypeOf v Is String)
            Dim hasDouble = values.Any(Function(v) TypeOf v Is Double)
            Dim hasLong = values.Any(Function(v) TypeOf v Is Long)
            If kind = "float" AndAlso hasString Then kind = ""
            If (kind = "bit" OrElse kind = "int" OrElse kind = "bigint") AndAlso (hasString OrElse hasDouble) Then kind = ""
            If kind = "" Then kind = If(hasString, "nvarchar", If(hasDouble, "float", If(hasLong, "int", If(values.Count > 0, "bit", "nvarchar"))))
            If kind = "int" AndAlso values.Any(Function(v) TypeOf v Is Long AndAlso (CLng(v) > Integer.MaxValue OrElse CLng(v) < Integer.MinValue)) Then kind = "bigint"
            Dim name = r.GetName(i)
            ' SQL Server keeps any alias the query gives a column, such as [1st] or [a(b)]. Here a
            ' name that starts with a digit or contains "(" or "'" is sent as empty.
            If name.Contains("(") OrElse name.Contains("'") OrElse (name <> "" AndAlso Char.IsDigit(name(0))) Then name = ""
            Dim col As New Column With {.Name = name, .Kind = kind}
            For Each row In rows
                Dim v = row(i)
                If TypeOf v Is DBNull Then Continue For
                Select Case kind
                    Case "bit" : row(i) = If(TypeOf v Is Boolean, v, CLng(v) <> 0)
                    Case "int" : row(i) = CInt(CLng(v))
                    Case "bigint" : row(i) = CLng(v)
                    Case "float" : row(i) = CDbl(v)
                    Case Else
                        row(i) = ToText(v)
                        If CStr(row(i)).Length > 4000 Then col.Max = True
                End Select
            Next
            cols.Add(col)
        Next
        Return cols
    End Function

    ' "[nvarchar](50)" -> "nvarchar"
    Private Shared Function BaseType(declared As String) As String
        Dim s = If(declared, "").Replace("[", "").Replace("]", "").Replace("""", "")
        If s.Contains("(") Then s = s.Substring(0, s.IndexOf("("c))
        Return s.Trim().ToLowerInvariant()
    End Function

    ' Evaluates the expressions of a token list as one SELECT row.
    Private Function Evaluate(toks As List(Of Token)) As Object()
        Dim fills As New List(Of String)
        Dim text = "SELECT " & Sql.Rewrite(toks, fills)
        Dim c = Conn(Db)
        For Each f In fills
            EnsureTran(c)
            Fill(c, f)
        Next
        Using cmd = c.CreateCommand()
            cmd.CommandText = text
            Using r = cmd.ExecuteReader()
                r.Read()
                Dim row(r.FieldCount - 1) As Object
                For i = 0 To r.FieldCount - 1
                    row(i) = RawValue(r, i)
                Next
                Return row
            End Using
        End Using
    End Function

    Private Sub RaiseError(toks As List(Of Token), sig As List(Of Token))
        If sig.Count < 2 OrElse sig(1).Text <> "(" Then Throw Unsupported(toks)
        Dim open = toks.IndexOf(sig(1))
        Dim depth = 0, close = -1
        For j = open To toks.Count - 1
            If toks(j).Kind = TokKind.Op AndAlso toks(j).Text = "(" Then depth += 1
            If toks(j).Kind = TokKind.Op AndAlso toks(j).Text = ")" Then depth -= 1
            If depth = 0 Then close = j : Exit For
        Next
        If close < 0 Then Throw Unsupported(toks)
        Dim v = Evaluate(toks.GetRange(open + 1, close - open - 1))
        If v.Length < 3 OrElse Not TypeOf v(0) Is String Then Throw Unsupported(toks)
        Dim msg = CStr(v(0)), text As New Text.StringBuilder, arg = 3
        Dim k = 0
        While k < msg.Length
            If msg(k) = "%"c AndAlso k + 1 < msg.Length Then
                If msg(k + 1) = "%"c Then
                    text.Append("%"c) : k += 2 : Continue While
                End If
                Dim e = k + 1
                ' Width, precision and flag characters are skipped, not applied: %5d prints the
                ' value without padding. SQL Server's RAISERROR applies them the way printf does.
                While e < msg.Length AndAlso "-+ #0123456789.lhI64".IndexOf(msg(e)) >= 0 : e += 1 : End While
                ' Every conversion, %x and %o included, prints the argument's plain text here. SQL
                ' Server prints hexadecimal for %x and octal for %o, so 255 with %x gives 255 in
                ' this stub where SQL Server gives ff.
                If e < msg.Length AndAlso "sdiuxXo".IndexOf(msg(e)) >= 0 Then
                    text.Append(If(arg < v.Length, If(TypeOf v(arg) Is DBNull, "(null)", ToText(v(arg))), "(null)"))
                    arg += 1 : k = e + 1 : Continue While
                End If
            End If
            text.Append(msg(k)) : k += 1
        End While
        Dim severity = CInt(v(1)), state = CInt(v(2))
        ' In this stub a severity above 10 ends the batch. In SQL Server, RAISERROR with severity
        ' 11 to 18 outside TRY...CATCH sends the error, and the following statements still run.
        If severity > 10 Then
            Out.Message(True, 50000, severity, text.ToString(), state)
            Throw New BatchError
        End If
        Out.Message(False, 50000, severity, text.ToString(), state)
    End Sub

    Private Sub AlterDatabase(toks As List(Of Token), sig As List(Of Token))
        If sig.Count < 6 OrElse sig(3).Up() <> "SET" Then Throw Unsupported(toks)
        Dim target = If(sig(2).Up() = "CURRENT", Db, FindDatabase(Sql.Unquote(sig(2))))
        If target Is Nothing Then Throw New ServerError(911, 16, "Database '" & Sql.Unquote(sig(2)) & "' does not exist. Make sure that the name is entered correctly.")
        Dim c = Conn(target)
        Select Case sig(4).Up()
            Case "COMPATIBILITY_LEVEL"
                If sig.Count < 7 OrElse sig(5).Text <> "=" OrElse sig(6).Kind <> TokKind.Num Then Throw Unsupported(toks)
                EnsureTran(c)
                ' Any number is stored as the level, and here it only shows up in sys.databases.
                ' SQL Server rejects levels it does not support and changes its behaviour to match
                ' the level it sets.
                SetSetting(c, "compatibility_level", Integer.Parse(sig(6).Text))
            Case "AUTO_CLOSE"
                If sig(5).Up() <> "ON" AndAlso sig(5).Up() <> "OFF" Then Throw Unsupported(toks)
                EnsureTran(c)
                SetSetting(c, "auto_close", sig(5).Up())
            Case Else
                Throw Unsupported(toks)
        End Select
    End Sub

    ' ALTER TABLE t ALTER COLUMN c definition: SQLite has no such statement, so the table is rebuilt with the
    ' column's new definition and its rows copied (NULLs into NOT NULL are refused); views find it by name.
    Private Sub AlterColumn(toks As List(Of Token), sig As List(Of Token), at As Integer)
        Dim table = Sql.SplitName(Sql.StatementText(sig.GetRange(2, at - 2))).Last(), column = sig(at + 2)
        Dim c = Conn(Db)
        EnsureTran(c)
        Dim o = Objects(c, "'table'").FirstOrDefault(Function(x) CStr(x(0)).Equals(table, StringComparison.OrdinalIgnoreCase))
        If o Is Nothing Then Throw New ServerError(4902, 16, "Cannot find the object """ & table & """ because it does not exist or you do not have permissions.")
        Dim name = CStr(o(0))
        ' The column's definition in the CREATE TABLE text runs from its name to the next top-level , or ).
        Dim parts = Sql.Tokenize(CStr(o(2)))
        Dim depth = 0, head = False, start = -1
        For i = 0 To parts.Count - 1
            Dim t = parts(i)
            If Not t.IsSig() Then Continue For
            If start >= 0 AndAlso depth = 1 AndAlso (t.Text = "," OrElse t.Text = ")") Then
                parts.RemoveRange(start, i - start)
                parts.Insert(start, New Token(TokKind.Word, column.Text & " " & Sql.Rewrite(toks.Skip(toks.IndexOf(column) + 1).ToList(), New List(Of String)).Trim()))
                Exit For
            End If
            If head AndAlso t.IsName(Sql.Unquote(column)) Then start = i
            head = (depth = 1 AndAlso t.Text = ",") OrElse (depth = 0 AndAlso t.Text = "(")
            If t.Text = "(" Then depth += 1
            If t.Text = ")" Then depth -= 1
        Next
        If start < 0 Then Throw New ServerError(4924, 16, "ALTER TABLE ALTER COLUMN failed because column '" & Sql.Unquote(column) & "' does not exist in table '" & name & "'.")
        Dim quoted = """" & name.Replace("""", """""") & """"
        Exec(c, "PRAGMA legacy_alter_table = ON")
        Exec(c, "DROP TABLE IF EXISTS __ss_rebuild")
        Exec(c, "CREATE TABLE __ss_rebuild " & Sql.StatementText(parts.Skip(parts.FindIndex(Function(t) t.Text = "(")).ToList()))
        Exec(c, "INSERT INTO __ss_rebuild SELECT * FROM " & quoted)
        Exec(c, "DROP TABLE " & quoted)
        Exec(c, "ALTER TABLE __ss_rebuild RENAME TO " & quoted)
    End Sub

    ' BACKUP DATABASE x TO DISK = 'path' [WITH ..., STATS = n]: copies the file in steps, reporting progress.
    Private Sub Backup(toks As List(Of Token), sig As List(Of Token))
        If sig.Count < 7 OrElse sig(1).Up() <> "DATABASE" OrElse sig(3).Up() <> "TO" OrElse sig(4).Up() <> "DISK" OrElse sig(5).Text <> "=" OrElse
            (sig(6).Kind <> TokKind.Str AndAlso sig(6).Kind <> TokKind.NStr) Then Throw Unsupported(toks)
        Dim name = Sql.Unquote(sig(2)), target = Sql.Unquote(sig(6))
        Dim stats = 0
        For k = 7 To sig.Count - 1
            If sig(k).Up() = "STATS" Then stats = If(k + 2 < sig.Count AndAlso sig(k + 1).Text = "=", Integer.Parse(sig(k + 2).Text), 10)
        Next
        Dim db = FindDatabase(name)
        If db Is Nothing Then
            Out.Message(True, 911, 16, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
            Throw New ServerError(3013, 16, "BACKUP DATABASE is terminating abnormally.")
        End If
        Dim steps As New List(Of Integer)
        Dim stepSize = If(stats > 0, Math.Min(stats, 100), 10)
        For p = stepSize To 99 Step stepSize
            steps.Add(p)
        Next
        steps.Add(100)
        Dim watch = Stopwatch.StartNew()
        Dim data As Byte()
        ' A read transaction keeps writers from committing while the file is read.
        Using lock = Open(db)
            Exec(lock, "BEGIN")
            Scalar(lock, "SELECT count(*) FROM sqlite_master")
            ' The backup file is a byte copy of the SQLite database file. It is not in the format
            ' SQL Server writes, so only this stub can read it back.
            Using src As New FileStream(FileOf(db), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                data = New Byte(CInt(src.Length) - 1) {}
                Dim got = 0
                While got < data.Length
                    got += src.Read(data, got, data.Length - got)
                End While
            End Using
            Exec(lock, "ROLLBACK")
        End Using
        Dim dst As FileStream
        Try
            dst = New FileStream(target, FileMode.Create, FileAccess.Write)
        Catch ex As Exception
            Out.Message(True, 3201, 16, "Cannot open backup device '" & target & "'. Operating system error: " & ex.Message)
            Throw New ServerError(3013, 16, "BACKUP DATABASE is terminating abnormally.")
        End Try
        Dim done = 0
        Dim ok = False
        Try
            For Each p In steps
                Dim upTo = CInt(CLng(data.Length) * p \ 100)
                dst.Write(data, done, upTo - done)
                done = upTo
                If stats > 0 Then
                    Out.Message(False, 3211, 0, p & " percent processed.")
                    Out.Flush(False)
                End If
                ' SQL Server has no such fixed delay. The copy is spread over about two seconds
                ' whatever the file size: with the default step of 10 there are ten steps of 200
                ' ms each.
                Thread.Sleep(2000 \ steps.Count)
                If Out.IsCancelled() Then Throw New CancelledException
            Next
            ok = True
        Finally
            dst.Close()
            If Not ok Then File.Delete(target)
        End Try
        Dim pages = (data.Length + 8191) \ 8192
        Dim seconds = watch.Elapsed.TotalSeconds
        ' The page count is the file size divided into 8 KB pages and rounded up, and the file is
        ' named after the database. SQL Server counts data and log pages separately and names the
        ' logical files.
        Out.Message(False, 4035, 0, "Processed " & pages & " pages for database '" & db & "', file '" & db & "' on file 1.")
        Out.Message(False, 3014, 0, String.Format(CultureInfo.InvariantCulture, "BACKUP DATABASE successfully processed {0} pages in {1:0.000} seconds ({2:0.000} MB/sec).",
                                                   pages, seconds, data.Length / 1048576.0 / Math.Max(seconds, 0.001)))
    End Sub

    ' Visible tables and views of a database file: name, type, sql, rowid.
    Private Shared Function Objects(c As SqliteConnection, Optional types As String = "'table','view'") As List(Of Object())
        Dim result As New List(Of Object())
        Using cmd = c.CreateCommand()
            cmd.CommandText = "SELECT name, type, sql, rowid FROM main.sqlite_master WHERE type IN (" & types & ")" & Hidden & " ORDER BY rowid"
            Using r = cmd.ExecuteReader()
                While r.Read()
                    result.Add({r.GetString(0), r.GetString(1), If(r.IsDBNull(2), "", r.GetString(2)), r.GetInt64(3)})
                End While
            End Using
        End Using
        Return result
    End Function

    ' Fills a catalog view (a TEMP table) for the statement about to run.
    Private Sub Fill(c As SqliteConnection, name As String)
        Dim columns As String = Nothing
        Dim rows As New List(Of Object())
        Select Case name
            Case "__ss_sys_databases"
                columns = "name nvarchar(128), database_id int, state_desc nvarchar(60), compatibility_level int"
                ' Master gets id 1 and other databases get ids from 5 upward, in the order
                ' Databases returns them. SQL Server always also lists tempdb, model and msdb as
                ' ids 2 to 4, but this stub has no rows for them.
                Dim id = 4
                For Each n In Databases()
                    Dim isMaster = n.Equals("master", StringComparison.OrdinalIgnoreCase)
                    If Not isMaster Then id += 1
                    rows.Add({n, If(isMaster, 1, id), "ONLINE", Setting(Conn(n), "compatibility_level", 150)})
                Next
            Case "__ss_sys_database_files"
                columns = "file_id int, type int, name nvarchar(128), physical_name nvarchar(260)"
                rows.Add({1, 0, Db, Path.GetFullPath(FileOf(Db))})
            Case "__ss_is_tables"
                columns = "TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME nvarchar(128), TABLE_TYPE nvarchar(10)"
                For Each o In Objects(c)
                    ' Every object is reported in schema dbo, since SQLite files have no schemas.
                    ' The four columns here are fewer than the SQL Server view has.
                    rows.Add({Db, "dbo", o(0), If(CStr(o(1)) = "view", "VIEW", "BASE TABLE")})
                Next
            Case "__ss_is_columns"
                columns = "TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME nvarchar(128), COLUMN_NAME nvarchar(128), ORDINAL_POSITION int, " &
                          "COLUMN_DEFAULT nvarchar(4000), IS_NULLABLE nvarchar(3), DATA_TYPE nvarchar(128), CHARACTER_MAXIMUM_LENGTH int"
                For Each o In Objects(c)
                    Using cmd = c.CreateCommand()
                        cmd.CommandText = "PRAGMA main.table_info(""" & CStr(o(0)).Replace("""", """""") & """)"
                        Using r = cmd.ExecuteReader()
                            While r.Read()
                                Dim declared = If(r.IsDBNull(2), "", r.GetString(2))
                                Dim dataType = BaseType(declared)
                                Dim length As Object = DBNull.Value
                                If {"char", "varchar", "nchar", "nvarchar", "binary", "varbinary"}.Contains(dataType) Then
                                    Dim args = If(declared.Contains("("), declared.Substring(declared.IndexOf("("c) + 1).TrimEnd(")"c, " "c).Trim(), "")
                                    length = If(args = "", 1, If(args.ToLowerInvariant() = "max", -1, CInt(Integer.Parse(args.Split(","c)(0).Trim()))))
                                End If
                                Dim notNull = Convert.ToInt64(r.GetValue(3)) <> 0 OrElse Convert.ToInt64(r.GetValue(5)) > 0
                                rows.Add({Db, "dbo", o(0), r.GetString(1), Convert.ToInt64(r.GetValue(0)) + 1, If(r.IsDBNull(4), DBNull.Value, r.GetValue(4)),
                                          If(notNull, "NO", "YES"), dataType, length})
                            End While
                        End Using
                    End Using
                Next
            Case "__ss_is_views"
                columns = "TABLE_CATALOG nvarchar(128), TABLE_SCHEMA nvarchar(128), TABLE_NAME nvarchar(128), VIEW_DEFINITION nvarchar(4000)"
                Dim texts As New Dictionary(Of String, String)
                If CLng(Scalar(c, "SELECT count(*) FROM main.sqlite_master WHERE name = '__ss_viewtext'")) > 0 Then
                    Using cmd = c.CreateCommand()
                        cmd.CommandText = "SELECT sql, original FROM main.__ss_viewtext"
                        Using r = cmd.ExecuteReader()
                            While r.Read()
                                texts(r.GetString(0)) = r.GetString(1)
                            End While
                        End Using
                    End Using
                End If
                For Each o In Objects(c, "'view'")
                    Dim original As String = Nothing
                    rows.Add({Db, "dbo", o(0), If(texts.TryGetValue(CStr(o(2)), original), original, o(2))})
                Next
        End Select
        Exec(c, "DROP TABLE IF EXISTS temp." & name)
        Exec(c, "CREATE TEMP TABLE " & name & " (" & columns.Replace(")", ") COLLATE NOCASE") & ")")
        For Each row In rows
            Exec(c, "INSERT INTO temp." & name & " VALUES (" & String.Join(", ", Enumerable.Range(0, row.Length).Select(Function(i) "@p" & i)) & ")", row)
        Next
    End Sub

    ' OBJECT_ID(name [, type]): the sqlite_master rowid of a table ('U') or view ('V'), or NULL.
    Public Function ObjectId(name As String, type As String) As Object
        Dim parts = Sql.SplitName(name)
        If parts.Count > 3 Then Return DBNull.Value
        Dim database = Db
        If parts.Count = 3 Then database = FindDatabase(parts(0))
        If database Is Nothing Then Return DBNull.Value
        If parts.Count >= 2 AndAlso parts(parts.Count - 2) <> "" AndAlso Not parts(parts.Count - 2).Equals("dbo", StringComparison.OrdinalIgnoreCase) Then Return DBNull.Value
        Dim types As String
        Select Case If(type, "").Trim().ToUpperInvariant()
            Case "" : types = "'table','view'"
            Case "U" : types = "'table'"
            Case "V" : types = "'view'"
            Case Else : Return DBNull.Value
        End Select
        Dim o = Objects(Conn(database), types).FirstOrDefault(Function(x) CStr(x(0)).Equals(parts.Last(), StringComparison.OrdinalIgnoreCase))
        ' The id returned is the SQLite rowid of the object's sqlite_master row. Ids therefore
        ' start small and can repeat across databases, unlike SQL Server object ids. Types other
        ' than U and V, such as P, always give NULL here, as do schemas other than dbo.
        Return If(o Is Nothing, DBNull.Value, o(3))
    End Function
End Class

' Ends a batch after its error message was sent.
Public Class BatchError
    Inherits Exception
End Class

' The T-SQL functions, registered with SQLite.
<SqliteFunction(Name:="QUOTENAME", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class QuoteNameFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If TypeOf args(0) Is DBNull Then Return DBNull.Value
        ' QUOTENAME takes only one argument here, so there is no choice of quote character. A name
        ' longer than 128 characters is still quoted, whereas SQL Server returns NULL for it.
        Return "[" & CStr(args(0)).Replace("]", "]]") & "]"
    End Function
End Class

<SqliteFunction(Name:="OBJECT_ID", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class ObjectIdFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args.Length = 0 OrElse TypeOf args(0) Is DBNull Then Return DBNull.Value
        Return Engine.Current.ObjectId(CStr(args(0)), If(args.Length > 1 AndAlso Not TypeOf args(1) Is DBNull, CStr(args(1)), ""))
    End Function
End Class

<SqliteFunction(Name:="DB_NAME", Arguments:=0, FuncType:=FunctionType.Scalar)>
Public Class DbNameFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        ' DB_NAME takes no argument here. In SQL Server an optional database id names another
        ' database.
        Return Engine.Current.Db
    End Function
End Class

<SqliteFunction(Name:="__ss_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
Public Class LeftFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If TypeOf args(0) Is DBNull OrElse TypeOf args(1) Is DBNull Then Return DBNull.Value
        Dim s = Convert.ToString(args(0), CultureInfo.InvariantCulture)
        ' A negative length gives an empty string here, while SQL Server's LEFT raises an invalid
        ' length error.
        Return s.Substring(0, Math.Max(0, Math.Min(s.Length, Convert.ToInt32(args(1)))))
    End Function
End Class

<SqliteFunction(Name:="LEN", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class LenFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If TypeOf args(0) Is DBNull Then Return DBNull.Value
        Return CLng(Convert.ToString(args(0), CultureInfo.InvariantCulture).TrimEnd(" "c).Length)
    End Function
End Class

<SqliteFunction(Name:="CHARINDEX", Arguments:=-1, FuncType:=FunctionType.Scalar)>
Public Class CharIndexFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If args.Length < 2 OrElse args.Take(2).Any(Function(a) TypeOf a Is DBNull) Then Return DBNull.Value
        Dim find = Convert.ToString(args(0), CultureInfo.InvariantCulture), s = Convert.ToString(args(1), CultureInfo.InvariantCulture)
        Dim start = If(args.Length > 2 AndAlso Not TypeOf args(2) Is DBNull, Math.Max(1, Convert.ToInt32(args(2))), 1)
        If find = "" OrElse start > s.Length Then Return 0L
        Return CLng(s.IndexOf(find, start - 1, StringComparison.OrdinalIgnoreCase) + 1)
    End Function
End Class

<SqliteFunction(Name:="REVERSE", Arguments:=1, FuncType:=FunctionType.Scalar)>
Public Class ReverseFunction
    Inherits SqliteFunction
    Public Overrides Function Invoke(args() As Object) As Object
        If TypeOf args(0) Is DBNull Then Return DBNull.Value
        Return StrReverse(Convert.ToString(args(0), CultureInfo.InvariantCulture))
    End Function
End Class
