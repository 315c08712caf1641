' Stand-in for the schema-compare engine's database model: a database read either from a
' snapshot file (XML, see Snapshot.snp) or from a live server through System.Data.SqlClient.
' Only tables (with their columns) and views are modelled.

Imports System.Collections.Generic
Imports System.Linq
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports System.Xml
Imports RedGate.Shared.Utils
Imports RedGate.SQLCompare.UI.SmartDifferenceGroup

Namespace RedGate.SQLCompare.Engine

    Public Class ConnectionProperties
        Friend ReadOnly ServerName As String
        Friend ReadOnly DatabaseName As String
        Friend ReadOnly IntegratedSecurity As Boolean
        Friend ReadOnly UserName As String
        Friend ReadOnly Password As String

        Public Sub New(serverName As String, databaseName As String)
            Me.ServerName = serverName
            Me.DatabaseName = databaseName
            IntegratedSecurity = True
        End Sub

        Public Sub New(serverName As String, databaseName As String, userName As String, password As String)
            Me.ServerName = serverName
            Me.DatabaseName = databaseName
            Me.UserName = userName
            Me.Password = password
        End Sub

        Friend Function ConnectionString() As String
            Return Build(ServerName, DatabaseName, IntegratedSecurity, UserName, Password)
        End Function

        Friend Shared Function Build(server As String, database As String, integrated As Boolean, user As String, password As String) As String
            Dim b As New SqlConnectionStringBuilder()
            b.DataSource = server
            b.InitialCatalog = database
            If integrated Then
                b.IntegratedSecurity = True
            Else
                b.UserID = user
                b.Password = password
            End If
            Return b.ConnectionString
        End Function
    End Class

    Public Class Options
        Private _flags As Long

        Private Sub New(flags As Long)
            _flags = flags
        End Sub

        Public Shared ReadOnly Property [Default] As Options
            Get
                Return New Options(0)
            End Get
        End Property

        Public Shared ReadOnly Property IgnoreExtendedProperties As New Options(1)
        Public Shared ReadOnly Property IgnoreUsers As New Options(2)
        Public Shared ReadOnly Property IgnorePermissions As New Options(4)
        Public Shared ReadOnly Property IgnoreUserProperties As New Options(8)
        Public Shared ReadOnly Property IgnoreFullTextIndexing As New Options(16)
        Public Shared ReadOnly Property IgnoreSynonymDependencies As New Options(32)

        ' Adds the option's flags to this instance and returns it.
        Public Function Plus(other As Options) As Options
            _flags = _flags Or other._flags
            Return Me
        End Function
    End Class

    Public Enum FunctionType
        InlineTableFunction
        MultiStatementTableFunction
    End Enum

    Public Class DatabaseFunction
        Public Property FunctionType As FunctionType
    End Class

    Friend Class ColumnDef
        Friend Name As String
        Friend Type As String
        Friend Nullable As Boolean

        Friend Function Script() As String
            Return Work.Quote(Name) & " " & Type & If(Nullable, " NULL", " NOT NULL")
        End Function

        Friend Function SameAs(other As ColumnDef) As Boolean
            Return NormaliseType(Type) = NormaliseType(other.Type) AndAlso Nullable = other.Nullable
        End Function

        Private Shared Function NormaliseType(t As String) As String
            Return Regex.Replace(t, "\s+", "").ToLowerInvariant()
        End Function
    End Class

    Friend Class TableDef
        Friend Name As String
        Friend ReadOnly Columns As New List(Of ColumnDef)

        Friend Function FindColumn(name As String) As ColumnDef
            Return Columns.Find(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Friend Function SameAs(other As TableDef) As Boolean
            If Columns.Count <> other.Columns.Count Then Return False
            For Each c In Columns
                Dim o = other.FindColumn(c.Name)
                If o Is Nothing OrElse Not c.SameAs(o) Then Return False
            Next
            Return True
        End Function
    End Class

    Friend Class ViewDef
        Friend Name As String
        Friend Definition As String

        Friend Function SameAs(other As ViewDef) As Boolean
            Return Normalise(Definition) = Normalise(other.Definition)
        End Function

        Private Shared Function Normalise(sql As String) As String
            Dim s = Regex.Replace(sql, "(\[dbo\]|\bdbo)\s*\.\s*", "", RegexOptions.IgnoreCase)
            s = s.Replace("[", "").Replace("]", "")
            Return Regex.Replace(s, "\s+", " ").Trim().ToLowerInvariant()
        End Function
    End Class

    Public Class Database
        Implements IDisposable

        Public Property ConnectionProperties As ConnectionProperties
        Public Property DateScripted As Date
        Public Status As StatusEventHandler
        ''' <summary>
        ''' Nothing in this stub ever fills Functions, so it stays empty after Register or
        ''' LoadFromDisk, unlike SQL Compare, where it lists the database's functions.
        ''' </summary>
        Public ReadOnly Property Functions As New Dictionary(Of String, DatabaseFunction)(StringComparer.OrdinalIgnoreCase)

        Friend ReadOnly Tables As New Dictionary(Of String, TableDef)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Views As New Dictionary(Of String, ViewDef)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly _lock As New Object
        Private _cancelled As Boolean
        Private _command As SqlCommand

        Public Sub LoadFromDisk(fileName As String, unused As Boolean)
            Report("Reading snapshot " & fileName, 0)
            Dim doc As New XmlDocument()
            doc.Load(fileName)
            Dim root = doc.DocumentElement
            If root.Name <> "Snapshot" Then Throw New FormatException(fileName & " is not a snapshot file.")
            DateScripted = XmlConvert.ToDateTime(root.GetAttribute("DateScripted"), XmlDateTimeSerializationMode.Unspecified)
            Tables.Clear()
            Views.Clear()
            For Each el As XmlElement In root.SelectNodes("Table")
                CheckCancelled()
                Dim t As New TableDef With {.Name = el.GetAttribute("Name")}
                For Each c As XmlElement In el.SelectNodes("Column")
                    t.Columns.Add(New ColumnDef With {.Name = c.GetAttribute("Name"), .Type = c.GetAttribute("Type"),
                                                      .Nullable = XmlConvert.ToBoolean(c.GetAttribute("Nullable"))})
                Next
                Tables.Add(t.Name, t)
            Next
            For Each el As XmlElement In root.SelectNodes("View")
                CheckCancelled()
                Views.Add(el.GetAttribute("Name"), New ViewDef With {.Name = el.GetAttribute("Name"), .Definition = el.InnerText.Trim()})
            Next
            Report(String.Format("Read {0} tables and {1} views from the snapshot", Tables.Count, Views.Count), 100)
        End Sub

        ''' <summary>
        ''' This stub reads only tables with their columns and views, and it ignores options,
        ''' whereas SQL Compare's Register reads every supported object type and honours the options
        ''' given.
        ''' </summary>
        Public Sub Register(connection As ConnectionProperties, options As Options)
            ConnectionProperties = connection
            Tables.Clear()
            Views.Clear()
            Using cn As New SqlConnection(connection.ConnectionString())
                Report("Connecting to " & connection.ServerName, 0)
                cn.Open()

                Report("Reading tables", 10)
                Query(cn, "SELECT TABLE_NAME, TABLE_TYPE FROM INFORMATION_SCHEMA.TABLES",
                      Sub(r)
                          If CStr(r("TABLE_TYPE")) = "BASE TABLE" Then Tables(CStr(r("TABLE_NAME"))) = New TableDef With {.Name = CStr(r("TABLE_NAME"))}
                      End Sub)

                Report("Reading columns", 40)
                Dim positions As New Dictionary(Of ColumnDef, Integer)
                Query(cn, "SELECT TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION, IS_NULLABLE, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH FROM INFORMATION_SCHEMA.COLUMNS",
                      Sub(r)
                          Dim t As TableDef = Nothing
                          If Not Tables.TryGetValue(CStr(r("TABLE_NAME")), t) Then Return
                          Dim type = CStr(r("DATA_TYPE")).ToLowerInvariant()
                          If Not IsDBNull(r("CHARACTER_MAXIMUM_LENGTH")) Then
                              Dim len = Convert.ToInt32(r("CHARACTER_MAXIMUM_LENGTH"))
                              type &= If(len = -1, "(max)", "(" & len & ")")
                          End If
                          Dim c As New ColumnDef With {.Name = CStr(r("COLUMN_NAME")), .Type = type, .Nullable = CStr(r("IS_NULLABLE")) = "YES"}
                          t.Columns.Add(c)
                          positions(c) = Convert.ToInt32(r("ORDINAL_POSITION"))
                      End Sub)
                For Each t In Tables.Values
                    t.Columns.Sort(Function(a, b) positions(a).CompareTo(positions(b)))
                Next

                Report("Reading views", 70)
                Query(cn, "SELECT TABLE_NAME, VIEW_DEFINITION FROM INFORMATION_SCHEMA.VIEWS",
                      Sub(r) Views(CStr(r("TABLE_NAME"))) = New ViewDef With {.Name = CStr(r("TABLE_NAME")), .Definition = CStr(r("VIEW_DEFINITION")).Trim()})
            End Using
            Report(String.Format("Read {0} tables and {1} views from {2}", Tables.Count, Views.Count, connection.DatabaseName), 100)
        End Sub

        Public Sub RegisterForDataCompare(connection As ConnectionProperties, options As Options)
            Register(connection, options)
        End Sub

        ''' <summary>
        ''' The options are ignored here, so flags such as IgnoreUsers or IgnoreExtendedProperties
        ''' change nothing in this stub, unlike SQL Compare, which uses them to decide what counts
        ''' as a difference.
        ''' </summary>
        Public Function CompareWith(other As Database, options As Options) As Differences
            Dim result As New Differences()
            For Each name In Names(Tables.Keys, other.Tables.Keys)
                Dim t1 As TableDef = Nothing, t2 As TableDef = Nothing
                Tables.TryGetValue(name, t1)
                other.Tables.TryGetValue(name, t2)
                result.Items.Add(New Difference(ObjectType.Table, If(t1, t2).Name, t1, t2, t1 IsNot Nothing AndAlso t2 IsNot Nothing AndAlso t1.SameAs(t2)))
            Next
            For Each name In Names(Views.Keys, other.Views.Keys)
                Dim v1 As ViewDef = Nothing, v2 As ViewDef = Nothing
                Views.TryGetValue(name, v1)
                other.Views.TryGetValue(name, v2)
                result.Items.Add(New Difference(ObjectType.View, If(v1, v2).Name, v1, v2, v1 IsNot Nothing AndAlso v2 IsNot Nothing AndAlso v1.SameAs(v2)))
            Next
            Return result
        End Function

        Public Sub CancelOperation()
            SyncLock _lock
                _cancelled = True
                If _command IsNot Nothing Then _command.Cancel()
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Tables.Clear()
            Views.Clear()
            Functions.Clear()
        End Sub

        Private Shared Function Names(a As IEnumerable(Of String), b As IEnumerable(Of String)) As List(Of String)
            Dim all = a.Union(b, StringComparer.OrdinalIgnoreCase).ToList()
            all.Sort(StringComparer.OrdinalIgnoreCase)
            Return all
        End Function

        Private Sub Query(cn As SqlConnection, sql As String, onRow As Action(Of SqlDataReader))
            Using cmd As New SqlCommand(sql, cn)
                SyncLock _lock
                    CheckCancelled()
                    _command = cmd
                End SyncLock
                Try
                    Using r = cmd.ExecuteReader()
                        While r.Read()
                            CheckCancelled()
                            onRow(r)
                        End While
                    End Using
                Finally
                    SyncLock _lock
                        _command = Nothing
                    End SyncLock
                End Try
            End Using
        End Sub

        Private Sub CheckCancelled()
            If _cancelled Then Throw New OperationCanceledException("The operation was cancelled.")
        End Sub

        Private Sub Report(message As String, percentage As Integer)
            StatusReport.Report(Status, Me, message, percentage)
        End Sub
    End Class

End Namespace
