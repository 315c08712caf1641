' Stand-in for the schema-compare engine's comparison results (Differences, Difference and
' their enums) and for Work, which scripts the differences into an ExecutionBlock.

Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Imports RedGate.Shared.ComparisonInterfaces
Imports RedGate.Shared.Utils
Imports RedGate.SQLCompare.UI.SmartDifferenceGroup

Namespace RedGate.Shared.ComparisonInterfaces

    Public Enum DifferenceType
        OnlyIn1
        OnlyIn2
        Different
        Equal
    End Enum

End Namespace

Namespace RedGate.SQLCompare.UI.SmartDifferenceGroup

    Public Enum ObjectType
        Table
        View
        Role
        [User]
        ExtendedProperty
    End Enum

End Namespace

Namespace RedGate.SQLCompare.Engine

    Public Class Difference
        Friend ReadOnly In1 As Object
        Friend ReadOnly In2 As Object

        Friend Sub New(objectType As ObjectType, name As String, in1 As Object, in2 As Object, equal As Boolean)
            DatabaseObjectType = objectType
            Me.Name = name
            Me.In1 = in1
            Me.In2 = in2
            If in2 Is Nothing Then
                Type = DifferenceType.OnlyIn1
            ElseIf in1 Is Nothing Then
                Type = DifferenceType.OnlyIn2
            Else
                Type = If(equal, DifferenceType.Equal, DifferenceType.Different)
            End If
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Type As DifferenceType
        Public ReadOnly Property DatabaseObjectType As ObjectType
        Public Property Selected As Boolean = True
    End Class

    Public Class Differences
        Implements IEnumerable(Of Difference)

        Friend ReadOnly Items As New List(Of Difference)

        Public Function GetEnumerator() As IEnumerator(Of Difference) Implements IEnumerable(Of Difference).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items.GetEnumerator()
        End Function
    End Class

    Public Class Work
        Public Status As StatusEventHandler
        Public ReadOnly Property ExecutionBlock As Global.RedGate.Shared.SQL.ExecutionBlock.ExecutionBlock

        Private _cancelled As Boolean

        ' Scripts every selected, unequal difference so that database 2 comes to match database 1:
        ' view drops first, then table changes, then view creates; one statement per batch.
        Public Sub BuildFromDifferences(differences As Differences, options As Options, unused As Boolean)
            Dim viewDrops As New List(Of String), tables As New List(Of String), viewCreates As New List(Of String)
            ' The options argument and the trailing Boolean are ignored here, whereas SQL Compare
            ' applies its comparison options when it scripts differences.
            Dim todo = differences.Where(Function(d) d.Selected AndAlso d.Type <> DifferenceType.Equal).ToList()
            For i = 0 To todo.Count - 1
                If _cancelled Then Throw New OperationCanceledException("The operation was cancelled.")
                Dim d = todo(i)
                Dim name = "[dbo]." & Quote(d.Name)
                Dim action As String
                If d.DatabaseObjectType = ObjectType.Table Then
                    Dim t1 = CType(d.In1, TableDef), t2 = CType(d.In2, TableDef)
                    Select Case d.Type
                        Case DifferenceType.OnlyIn1
                            action = "CREATE TABLE "
                            tables.Add("CREATE TABLE " & name & " (" & String.Join(", ", t1.Columns.Select(Function(c) c.Script())) & ")")
                        Case DifferenceType.OnlyIn2
                            action = "DROP TABLE "
                            tables.Add("DROP TABLE " & name)
                        Case Else
                            action = "ALTER TABLE "
                            For Each c In t1.Columns
                                Dim live = t2.FindColumn(c.Name)
                                If live Is Nothing Then
                                    tables.Add("ALTER TABLE " & name & " ADD " & c.Script())
                                ElseIf Not c.SameAs(live) Then
                                    tables.Add("ALTER TABLE " & name & " ALTER COLUMN " & c.Script())
                                End If
                            Next
                            For Each c In t2.Columns
                                If t1.FindColumn(c.Name) Is Nothing Then tables.Add("ALTER TABLE " & name & " DROP COLUMN " & Quote(c.Name))
                            Next
                    End Select
                Else
                    ' Every difference that is not a table is scripted as a view in this stub,
                    ' whereas SQL Compare scripts each object type with its own statements.
                    action = If(d.Type = DifferenceType.OnlyIn1, "CREATE VIEW ", If(d.Type = DifferenceType.OnlyIn2, "DROP VIEW ", "DROP and CREATE VIEW "))
                    If d.Type <> DifferenceType.OnlyIn1 Then viewDrops.Add("DROP VIEW " & name)
                    If d.Type <> DifferenceType.OnlyIn2 Then viewCreates.Add(CType(d.In1, ViewDef).Definition)
                End If
                StatusReport.Report(Status, Me, "Scripting " & action & name, i * 100 \ todo.Count)
            Next
            _ExecutionBlock = New Global.RedGate.Shared.SQL.ExecutionBlock.ExecutionBlock(viewDrops.Concat(tables).Concat(viewCreates))
            StatusReport.Report(Status, Me, "Scripted " & _ExecutionBlock.BatchCount & " batches", 100)
        End Sub

        Public Sub CancelOperation()
            _cancelled = True
        End Sub

        Friend Shared Function Quote(name As String) As String
            Return "[" & name.Replace("]", "]]") & "]"
        End Function
    End Class

End Namespace
