' Stand-in for SQL Server Management Objects (SMO), Microsoft.SqlServer.Management.Smo:
' Server, its Databases and Database.ExecuteNonQuery / ExecuteWithResults on System.Data.SqlClient.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Management.Common

Namespace Microsoft.SqlServer.Management.Smo

    Public Class Server
        Public ReadOnly Property ConnectionContext As ServerConnection
        Public ReadOnly Property Databases As DatabaseCollection

        Public Sub New(ByVal serverConnection As ServerConnection)
            ConnectionContext = serverConnection
            Databases = New DatabaseCollection(Me)
        End Sub
    End Class

    Public Class DatabaseCollection
        Private ReadOnly _server As Server
        Private _names As List(Of String)

        Friend Sub New(ByVal server As Server)
            _server = server
        End Sub

        Private Function Names() As List(Of String)
            If _names Is Nothing Then
                Dim list As New List(Of String)
                Using cmd = _server.ConnectionContext.CreateCommand("SELECT name FROM sys.databases"),
                      reader = cmd.ExecuteReader()
                    While reader.Read()
                        list.Add(reader.GetString(0))
                    End While
                End Using
                _names = list
            End If
            Return _names
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Names().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Database
            Get
                Return New Database(_server, Names()(index))
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Database
            Get
                Using cmd = _server.ConnectionContext.CreateCommand("SELECT name FROM sys.databases WHERE name = @name")
                    cmd.Parameters.Add("@name", SqlDbType.NVarChar, 128).Value = name
                    Dim found = cmd.ExecuteScalar()
                    If found Is Nothing OrElse IsDBNull(found) Then Return Nothing
                    Return New Database(_server, CStr(found))
                End Using
            End Get
        End Property
    End Class

    Public Class Database
        Private ReadOnly _server As Server

        Public ReadOnly Property Name As String

        Friend Sub New(ByVal server As Server, ByVal name As String)
            _server = server
            Me.Name = name
        End Sub

        Private Sub UseDatabase()
            Using cmd = _server.ConnectionContext.CreateCommand("USE [" & Name.Replace("]", "]]") & "]")
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>
        ''' The text runs as a single batch here, so any GO separator inside it is not split out and
        ''' is sent to the server with the rest, whereas SMO's Database.ExecuteNonQuery splits the
        ''' script on GO lines first.
        ''' </summary>
        Public Sub ExecuteNonQuery(ByVal sqlCommand As String)
            UseDatabase()
            ' A script ending in GO leaves an empty batch, which has nothing to run.
            If sqlCommand = "" Then Return
            Using cmd = _server.ConnectionContext.CreateCommand(sqlCommand)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Function ExecuteWithResults(ByVal sqlCommand As String) As DataSet
            UseDatabase()
            Dim ds As New DataSet()
            Using cmd = _server.ConnectionContext.CreateCommand(sqlCommand), adapter As New SqlDataAdapter(cmd)
                adapter.Fill(ds)
            End Using
            Return ds
        End Function
    End Class

End Namespace
