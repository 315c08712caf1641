''' <summary>
''' Two project-wide fields, a SQL string and a date, readable and writable from any code.
''' </summary>
Public Module SharedInfo
	Public strCallingSQL As String
	Public datSnapshotCreated As Date
End Module
