' Stand-in for SQL Server Management Objects (SMO), Microsoft.SqlServer.Management.Common:
' ServerConnection on System.Data.SqlClient, with one connection, its InfoMessage and transaction.
Imports System.Data.SqlClient

Namespace Microsoft.SqlServer.Management.Common

    Public Class ServerConnection
        Private ReadOnly _serverInstance As String
        Private ReadOnly _builder As New SqlConnectionStringBuilder()
        Private _connection As SqlConnection
        Private _transaction As SqlTransaction

        Public Event InfoMessage As SqlInfoMessageEventHandler

        Public Sub New(ByVal serverInstance As String)
            _serverInstance = serverInstance
            _builder.DataSource = serverInstance
            _builder.IntegratedSecurity = True
        End Sub

        Public Sub New(ByVal serverInstance As String, ByVal login As String, ByVal password As String)
            Me.New(serverInstance)
            _builder.IntegratedSecurity = False
            _builder.UserID = login
            _builder.Password = password
        End Sub

        Public ReadOnly Property ServerInstance As String
            Get
                Return _serverInstance
            End Get
        End Property

        Friend ReadOnly Property ConnectionString As String
            Get
                Return _builder.ConnectionString
            End Get
        End Property

        Private Function Connection() As SqlConnection
            If _connection Is Nothing Then
                Dim conn As New SqlConnection(ConnectionString)
                AddHandler conn.InfoMessage, Sub(sender, e) RaiseEvent InfoMessage(Me, e)
                conn.Open()
                _connection = conn
            End If
            Return _connection
        End Function

        Friend Function CreateCommand(ByVal sql As String) As SqlCommand
            Return New SqlCommand(sql, Connection(), _transaction) With {.CommandTimeout = 600}
        End Function

        Public Sub BeginTransaction()
            _transaction = Connection().BeginTransaction()
        End Sub

        Public Sub CommitTransaction()
            _transaction.Commit()
            _transaction = Nothing
        End Sub

        Public Sub RollBackTransaction()
            _transaction.Rollback()
            _transaction = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' This stub gives the class no members, unlike SMO's ServerMessageEventArgs, which carries the
    ''' server's SqlError.
    ''' </summary>
    Public Class ServerMessageEventArgs
        Inherits EventArgs
    End Class

End Namespace
