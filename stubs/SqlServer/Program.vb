' Stand-in for Microsoft SQL Server: a console program serving TDS on 127.0.0.1 for SqlClient, keeping
' each database as a SQLite file <dataFolder>/<name>.mdf.
' Usage: mono SqlServer.exe <port> <dataFolder> <login> <password> [setupScript ...]
Imports System.Collections.Generic
Imports System.Linq
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Mono.Data.Sqlite

''' <summary>
''' One login and password come from the command line, unlike SQL Server, and setup scripts run
''' against master before clients are accepted, split on GO lines, a separator SQL Server leaves to
''' client tools.
''' </summary>
Public Module Program
    Public DataFolder, Login, Password As String

    Public Function Main(args As String()) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("Usage: SqlServer.exe <port> <dataFolder> <login> <password> [setupScript ...]")
            Return 1
        End If
        Dim port = Integer.Parse(args(0))
        DataFolder = Path.GetFullPath(args(1))
        Login = args(2)
        Password = args(3)
        Directory.CreateDirectory(DataFolder)
        For Each f In {GetType(QuoteNameFunction), GetType(ObjectIdFunction), GetType(DbNameFunction), GetType(LeftFunction),
                       GetType(LenFunction), GetType(CharIndexFunction), GetType(ReverseFunction)}
            SqliteFunction.RegisterFunction(f)
        Next
        If Engine.FindDatabase("master") Is Nothing Then Engine.CreateDatabase("master")
        For Each script In args.Skip(4)
            Dim eng As New Engine("master")
            For Each batch In SplitGo(File.ReadAllText(script))
                eng.RunBatch(batch, Nothing, New Reply(Nothing))
            Next
            eng.Close()
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
        listener.Start()
        Console.WriteLine("Listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Dim client = listener.AcceptTcpClient()
            client.NoDelay = True
            Call New Session(client).Start()
        Loop
    End Function

    ' Batches of a script: lines holding only GO separate them.
    Private Function SplitGo(text As String) As List(Of String)
        Dim batches As New List(Of String)
        Dim cur As New Text.StringBuilder
        For Each line In text.Split({ControlChars.Lf})
            If line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                batches.Add(cur.ToString()) : cur.Clear()
            Else
                cur.Append(line).Append(ControlChars.Lf)
            End If
        Next
        batches.Add(cur.ToString())
        Return batches
    End Function
End Module
