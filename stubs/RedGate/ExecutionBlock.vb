' Stand-in for the schema-compare engine's script handling: ExecutionBlock (the batches of a
' synchronisation script), BlockSaver (writes the script to a file) and BlockExecutor (runs
' the batches in one transaction through System.Data.SqlClient).

Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports RedGate.Shared.Utils
Imports RedGate.Shared.Utils.IO
Imports RedGate.SQLCompare.Engine

Namespace RedGate.Shared.SQL.ExecutionBlock

    Public Class ExecutionBlock
        Implements IDisposable

        Friend ReadOnly Batches As List(Of String)

        Friend Sub New(batches As IEnumerable(Of String))
            Me.Batches = New List(Of String)(batches)
        End Sub

        ' The batches joined by GO lines.
        Friend Function ScriptText() As String
            Return String.Join(vbCrLf & "GO" & vbCrLf, Batches)
        End Function

        Public ReadOnly Property BatchCount As Integer
            Get
                Return Batches.Count
            End Get
        End Property

        Public ReadOnly Property LineCount As Integer
            Get
                Dim text = ScriptText()
                Return If(text = "", 0, text.Split({vbCrLf, vbLf}, StringSplitOptions.None).Length)
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Batches.Clear()
        End Sub
    End Class

End Namespace

Namespace RedGate.SQLCompare.UI

    Public Class BlockSaver
        Private ReadOnly _fileName As String
        Private ReadOnly _block As Global.RedGate.Shared.SQL.ExecutionBlock.ExecutionBlock

        Public Sub New(fileName As String, encoding As EncodingType, block As Global.RedGate.Shared.SQL.ExecutionBlock.ExecutionBlock)
            _fileName = fileName
            _block = block
        End Sub

        Public Sub SaveToFile()
            ' The encoding argument is ignored, so the script is always written as UTF-8 with a
            ' byte order mark, whereas SQL Compare writes it in the chosen EncodingType.
            File.WriteAllText(_fileName, _block.ScriptText(), Encoding.UTF8)
        End Sub
    End Class

End Namespace

Namespace RedGate.Shared.SQL

    Public Class BlockExecutor
        Public Status As StatusEventHandler

        Private ReadOnly _lock As New Object
        Private _cancelled As Boolean
        Private _command As SqlCommand

        ' The batch being run, or the one that failed.
        Public ReadOnly Property LastCommandText As String

        Public Sub ExecuteBlock(block As Global.RedGate.Shared.SQL.ExecutionBlock.ExecutionBlock, serverName As String, databaseName As String)
            ExecuteBlock(block, serverName, databaseName, True, Nothing, Nothing)
        End Sub

        Public Sub ExecuteBlock(block As Global.RedGate.Shared.SQL.ExecutionBlock.ExecutionBlock, serverName As String, databaseName As String,
                                integratedSecurity As Boolean, userName As String, password As String)
            Using cn As New SqlConnection(ConnectionProperties.Build(serverName, databaseName, integratedSecurity, userName, password))
                cn.Open()
                Dim tx = cn.BeginTransaction()
                Try
                    Dim n = block.Batches.Count
                    For i = 0 To n - 1
                        _LastCommandText = block.Batches(i)
                        StatusReport.Report(Status, Me, String.Format("Executing batch {0} of {1}", i + 1, n), i * 100 \ n)
                        Using cmd As New SqlCommand(block.Batches(i), cn, tx)
                            cmd.CommandTimeout = 0
                            SyncLock _lock
                                If _cancelled Then Throw New OperationCanceledException("The operation was cancelled.")
                                _command = cmd
                            End SyncLock
                            Try
                                cmd.ExecuteNonQuery()
                            Finally
                                SyncLock _lock
                                    _command = Nothing
                                End SyncLock
                            End Try
                        End Using
                    Next
                    If _cancelled Then Throw New OperationCanceledException("The operation was cancelled.")
                    tx.Commit()
                    StatusReport.Report(Status, Me, String.Format("Executed {0} batches", n), 100)
                Catch
                    Try
                        tx.Rollback()
                    Catch
                    End Try
                    Throw
                End Try
            End Using
        End Sub

        Public Sub CancelOperation()
            SyncLock _lock
                _cancelled = True
                If _command IsNot Nothing Then _command.Cancel()
            End SyncLock
        End Sub
    End Class

End Namespace
