' Stand-in for SQL Server Management Objects (SMO), Microsoft.SqlServer.Management.Smo:
' Backup (BACKUP DATABASE ... WITH STATS over System.Data.SqlClient, PercentComplete, Abort).
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace Microsoft.SqlServer.Management.Smo

    Public Enum BackupActionType
        Database
    End Enum

    Public Enum DeviceType
        File
    End Enum

    Public Class BackupDeviceItem
        Public ReadOnly Property Name As String
        Public ReadOnly Property DeviceType As DeviceType

        Public Sub New(ByVal name As String, ByVal deviceType As DeviceType)
            Me.Name = name
            Me.DeviceType = deviceType
        End Sub
    End Class

    Public Class PercentCompleteEventArgs
        Inherits EventArgs

        Public ReadOnly Property Percent As Integer

        Public Sub New(ByVal percent As Integer)
            Me.Percent = percent
        End Sub
    End Class

    Public Class Backup
        Private _command As SqlCommand

        Public Property Action As BackupActionType = BackupActionType.Database
        Public Property Database As String
        Public ReadOnly Property Devices As New List(Of BackupDeviceItem)
        Public Property Incremental As Boolean
        Public Property Initialize As Boolean
        Public Property Checksum As Boolean
        Public Property ContinueAfterError As Boolean
        Public Property FormatMedia As Boolean
        Public Property SkipTapeHeader As Boolean
        Public Property PercentCompleteNotification As Integer = 10

        Public Event PercentComplete(ByVal sender As Object, ByVal e As PercentCompleteEventArgs)

        Public Sub SqlBackup(ByVal srv As Server)
            Dim errors As New List(Of String)
            Using conn As New SqlConnection(srv.ConnectionContext.ConnectionString), cmd = conn.CreateCommand()
                cmd.CommandTimeout = 0
                cmd.Parameters.Add("@db", SqlDbType.NVarChar, 128).Value = Database
                Dim disks As New List(Of String)
                For i = 0 To Devices.Count - 1
                    disks.Add("DISK = @path" & i)
                    cmd.Parameters.Add("@path" & i, SqlDbType.NVarChar, 260).Value = Devices(i).Name
                Next
                Dim options As New List(Of String)
                If PercentCompleteNotification > 0 Then options.Add("STATS = " & PercentCompleteNotification)
                If Incremental Then options.Add("DIFFERENTIAL")
                If Initialize Then options.Add("INIT")
                If FormatMedia Then options.Add("FORMAT")
                If Checksum Then options.Add("CHECKSUM")
                If ContinueAfterError Then options.Add("CONTINUE_AFTER_ERROR")
                If SkipTapeHeader Then options.Add("SKIP")
                ' Action and each device's DeviceType are ignored, so this stub always issues
                ' BACKUP DATABASE to DISK, whereas SMO issues BACKUP LOG for BackupActionType.Log
                ' and uses the device kind that was set.
                cmd.CommandText = "BACKUP DATABASE @db TO " & String.Join(", ", disks) &
                                  If(options.Count > 0, " WITH " & String.Join(", ", options), "")

                ' Messages then arrive one by one while the command runs, errors among them.
                conn.FireInfoMessageEventOnUserErrors = True
                AddHandler conn.InfoMessage,
                    Sub(sender, e)
                        For Each err As SqlError In e.Errors
                            Dim m = Regex.Match(err.Message, "^(\d+) percent processed")
                            If err.Class > 10 Then
                                errors.Add(err.Message)
                            ElseIf m.Success Then
                                RaiseEvent PercentComplete(Me, New PercentCompleteEventArgs(CInt(m.Groups(1).Value)))
                            End If
                        Next
                    End Sub
                conn.Open()
                _command = cmd
                Try
                    cmd.ExecuteNonQuery()
                Finally
                    _command = Nothing
                End Try
            End Using
            ' Server errors surface as a plain Exception in this stub, whereas SMO reports a
            ' failed backup as a FailedOperationException.
            If errors.Count > 0 Then Throw New Exception(String.Join(Environment.NewLine, errors))
        End Sub

        Public Sub Abort()
            If _command IsNot Nothing Then _command.Cancel()
        End Sub
    End Class

End Namespace
