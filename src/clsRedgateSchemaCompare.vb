Imports RedGate.Shared.SQL.ExecutionBlock
Imports UpdateSchemaFromSnapshot.SharedInfo
Imports UpdateSchemaFromSnapshot.ReusableCode
Imports RedGate.SQLCompare.Engine
Imports RedGate.Shared.SQL
Imports RedGate.Shared.ComparisonInterfaces
Imports System.Threading
Imports RedGate.SQLCompare.UI.SmartDifferenceGroup
Imports Telerik.WinControls


''' <summary>
''' Runs the update steps from the UI thread. The long steps go to thread-pool workers while this
''' thread polls a completion flag and pumps messages, so the window keeps repainting and Cancel can
''' be clicked.
''' </summary>
Public Class clsRedgateSchemaCompare
	Private booIncludeStoredProcs As Boolean

	Private objDatabaseDetails As clsSQLServerDetails
	Private booCancel As Boolean
	''' <summary>
	''' Each worker writes its exception into one of these fields through a ByRef argument. Nothing
	''' means that step raised no exception.
	''' </summary>
	Dim SourceRegisterEx As Exception
	Dim DestRegisterEx As Exception
	Dim WorkBuildingEx As Exception
	Dim ExecBlockEx As Exception

	'Schema comparison variables
	Dim dbSource As Database
	Dim dbDest As Database
	''' <summary>
	''' Set to True by the completion callbacks on worker threads and polled by the wait loops on
	''' the UI thread.
	''' </summary>
	Dim booSourceComplete As Boolean
	Dim booDestComplete As Boolean
	Dim booExecBlockComplete As Boolean
	Dim booWorkBuildingComplete As Boolean

	Dim myWork As Work
	Dim tblDiffs As Differences
	Dim Block As ExecutionBlock
	Dim BlockExec As BlockExecutor
	Dim Opts As Options

	Public Enum StatusType
		Header = 1
		SmallText = 2
	End Enum

	''' <summary>
	''' Any name that is not among the snapshot's functions gives False, because the lookup
	''' exception is swallowed. dbSource must already be loaded.
	''' </summary>
	Public Function IsTableFunction(Diff As Difference) As Boolean
		Try
			Select Case dbSource.Functions(Diff.Name).FunctionType
				Case FunctionType.InlineTableFunction, FunctionType.MultiStatementTableFunction
					Return True
			End Select
		Catch ex As Exception

		End Try
		Return False
	End Function

	Public Function StartSchemaCompare() As Exception

		Try
			MainForm.lblCurrent.Visible = True
			MainForm.btnCancel.Visible = True

			'1. Register the snapshot database
			'2. Attempting to connect to a destination
			'3. Register the destination database
			'4. Attempting to compare your XYZ database with a snapshot
			'5. Get differences

			'Step 1
			dbSource = New Database()
			dbDest = New Database()

			If DatabaseDetails.UseIntegratedSecurity Then
				dbDest.ConnectionProperties = New ConnectionProperties(DatabaseDetails.Location & IIf(DatabaseDetails.IncludePort, "," & DatabaseDetails.Port, ""), DatabaseDetails.Database)
			Else
				dbDest.ConnectionProperties = New ConnectionProperties(DatabaseDetails.Location & IIf(DatabaseDetails.IncludePort, "," & DatabaseDetails.Port, ""), DatabaseDetails.Database, DatabaseDetails.UserName, DatabaseDetails.Password)
			End If

			' Set status callbacks
			dbSource.Status = AddressOf MainForm.StatusCallback
			dbDest.Status = AddressOf MainForm.StatusCallback

			myWork = New Work
			myWork.Status = AddressOf MainForm.StatusCallback

			BlockExec = New BlockExecutor
			BlockExec.Status = AddressOf MainForm.StatusCallback

			MainForm.AddStatusText(False, "Attempting to read from snapshot file...", StatusType.Header, ColorTranslator.FromWin32(RGB(215, 0, 105)))

			'Store the number of differences found
			Dim lngDiffCount As Long = 0

			'Ensure the complete flags are false
			booDestComplete = False
			' A previous run leaves these flags True. Without this reset, the wait loops below
			' would end before the new work had finished.
			booSourceComplete = False
			booExecBlockComplete = False
			booWorkBuildingComplete = False

			'----- Step 1: -----
			'Load the snapshot file
			Try
				' This only queues the work. Failures inside the worker arrive in
				' SourceRegisterEx, not in this Catch.
				ThreadPool.QueueUserWorkItem(AddressOf SourceRegister)
			Catch Ex As Exception
				MainForm.AddStatusText(False, Ex.Message & vbCrLf, StatusType.SmallText, Color.Red)
				Return Ex
			End Try
			'Wait for the source database to be loaded from the snapshot or a cancel to occur
			Do Until booSourceComplete = True Or Cancel = True
				' Wait pumps messages, so each check can come up to 700 ms after the worker has
				' finished.
				Wait(700)
			Loop

			'Check for cancellation
			If Cancel = True Then Return Nothing


			'Set the status of the progress bar to the total width
			MainForm.SetProgressBar(100)

			If SourceRegisterEx Is Nothing Then
				MainForm.AddStatusText(False, "Snapshot Database Registered Successfully (Created " & datSnapshotCreated.ToString & ")" & vbCrLf, StatusType.Header, ColorTranslator.FromWin32(RGB(77, 73, 72)))
			Else
				MainForm.AddStatusText(False, "Source Database Registration Failed" & vbCrLf, StatusType.Header, Color.Red)
				Return SourceRegisterEx
			End If

			'Check for cancellation
			If Cancel = True Then Return Nothing

			'----- Step 2: -----
			'Attempt to connect to SQL Server
			MainForm.AddStatusText(False, "Attempting to connect to " & DatabaseDetails.Database & " on " & DatabaseDetails.Location & "...", StatusType.Header, ColorTranslator.FromWin32(RGB(215, 0, 105)))
			Try
				ThreadPool.QueueUserWorkItem(AddressOf DestRegister)
			Catch Ex As Exception
				MainForm.AddStatusText(False, Ex.Message & vbCrLf, StatusType.SmallText, Color.Red)
				Return Ex
			End Try
			'Wait for the destination database to be loaded or a cancel to occur
			Do Until booDestComplete = True Or Cancel = True
				Wait(700)
			Loop

			'Check for cancellation
			If Cancel = True Then Return Nothing

			If DestRegisterEx Is Nothing Then
				MainForm.AddStatusText(False, "Destination Database Registered Successfully" & vbCrLf, StatusType.Header, ColorTranslator.FromWin32(RGB(77, 73, 72)))
			Else
				MainForm.AddStatusText(False, "Destination Database Registration Failed" & vbCrLf, StatusType.Header, Color.Red)
				Return DestRegisterEx
			End If

			MainForm.SetProgressBar(100)

			' Lets the window repaint before the comparison. CompareWith runs on this thread, and
			' no clicks, Cancel included, are handled until it returns.
			Application.DoEvents()

			'----- Step 3: -----
			'Start comparison
			MainForm.AddStatusText(False, "Attempting to compare your " & DatabaseDetails.Database & " database with a snapshot...", StatusType.Header, ColorTranslator.FromWin32(RGB(215, 0, 105)))
			' -- Comparison stage -- 
			Opts = Options.Default
			Opts.Plus(Options.IgnoreExtendedProperties)
			Opts.Plus(Options.IgnoreUsers)
			Opts.Plus(Options.IgnorePermissions)
			Opts.Plus(Options.IgnoreUserProperties)
			Opts.Plus(Options.IgnoreFullTextIndexing)
			Opts.Plus(Options.IgnoreSynonymDependencies)

			tblDiffs = dbSource.CompareWith(dbDest, Opts)


			For Each Diff As Difference In tblDiffs
				Select Case Diff.DatabaseObjectType
					' Deselected, so they are neither listed nor counted.
					Case ObjectType.Role, ObjectType.[User], ObjectType.ExtendedProperty
						Diff.Selected = False
						Continue For
				End Select

				'we don't care about objects that only exist in the db and not the snapshot
				If Diff.Type = DifferenceType.OnlyIn2 Then
					Continue For
				End If

				MainForm.AddStatusText(False, String.Format("{0} {1} {2}", Diff.Type.ToString(), Diff.DatabaseObjectType.ToString(), Diff.Name), StatusType.SmallText, Color.SkyBlue)
				lngDiffCount += 1
			Next

			Application.DoEvents()
			MainForm.AddStatusText(False, "Comparison successful. " & lngDiffCount.ToString("#,0") & " differences were found." & vbCrLf, StatusType.Header, ColorTranslator.FromWin32(RGB(77, 73, 72)))

			'Check for cancellation
			If Cancel = True Then Return Nothing

			'----- Step 4: -----
			'Build the script
			MainForm.AddStatusText(False, "Building SQL Script", StatusType.Header, ColorTranslator.FromWin32(RGB(77, 73, 72)))
			'Start work building
			Try
				ThreadPool.QueueUserWorkItem(AddressOf BuildDifferences)
			Catch Ex As Exception
				Return Ex
			End Try

			'Wait for the work object to be built
			Do Until booWorkBuildingComplete = True Or Cancel = True
				Wait(700)
			Loop

			'Set the status of the progress bar to the total width
			MainForm.SetProgressBar(100)

			'Check for cancellation
			If Cancel = True Then Return Nothing

			'----- Step 5: -----
			'Complete work and report results if any found
			'Load the block
			Block = myWork.ExecutionBlock

			'Check for cancellation
			If Cancel = True Then Return Nothing

			' Block.LineCount and BatchCount are read only when building raised no exception.
			If WorkBuildingEx Is Nothing Then
				MainForm.AddStatusText(False, "SQL Script Compilation successful. The synchronisation SQL contains " & Block.LineCount.ToString("#,0") & " lines in " & Block.BatchCount.ToString("#,0") & " batches" & vbCrLf, StatusType.Header, ColorTranslator.FromWin32(RGB(77, 73, 72)))
			Else
				MainForm.AddStatusText(False, "SQL Script Compilation Failed" & vbCrLf, StatusType.Header, Color.Red)
				Return WorkBuildingEx
			End If

			MainForm.AddStatusText(False, "Attempting to execute the SQL script to update " & DatabaseDetails.Database & " on " & DatabaseDetails.Location & vbCrLf, StatusType.Header, ColorTranslator.FromWin32(RGB(215, 0, 105)))

			Try
				' The server details travel as the work item's state object and are cast back in
				' StartBlockExec.
				ThreadPool.QueueUserWorkItem(AddressOf StartBlockExec, DatabaseDetails)
			Catch Ex As Exception
				Return Ex
			End Try

			'Wait for the block to be executed
			Do Until booExecBlockComplete = True Or Cancel = True
				Wait(700)
			Loop

			'Check for cancellation
			If Cancel = True Then Return Nothing

			'Set the status of the progress bar to the total width
			MainForm.SetProgressBar(100)

			If ExecBlockEx Is Nothing Then
				MainForm.AddStatusText(False, "SQL Execution Complete.", StatusType.Header, ColorTranslator.FromWin32(RGB(77, 73, 72)))
			Else
				MainForm.AddStatusText(False, "SQL Execution Failed" & vbCrLf, StatusType.Header, Color.Red)
				Return ExecBlockEx
			End If

			' Reached only when every step succeeded; the error and cancel paths return earlier
			' and leave these controls visible.
			MainForm.lblCurrent.Visible = False
			MainForm.btnCancel.Visible = False

		Catch Ex As Exception
			' Assigning to the function name sets the result without leaving, so the Finally block
			' still runs.
			StartSchemaCompare = Ex
		Finally
			'Check for cancellation
			If Cancel = True Then StartSchemaCompare = New Exception("The operation was cancelled")

			' By this point a cancelled run has had its Nothing result replaced with a
			' cancellation exception, so the caller can tell a cancel from success.
			Try
				'Reset the status to maximum for a graphical glitch (#24827)
				MainForm.SetProgressBar(100)

				' Disposed and cleared whatever the outcome. Because the fields are set to
				' Nothing, a later CancelOperation skips them.
				If dbSource IsNot Nothing Then dbSource.Dispose()
				If dbDest IsNot Nothing Then dbDest.Dispose()
				If Block IsNot Nothing Then Block.Dispose()

				dbSource = Nothing
				dbDest = Nothing
				myWork = Nothing
				Block = Nothing
				BlockExec = Nothing
				tblDiffs = Nothing
				Opts = Nothing
			Catch Ex As Exception
				StartSchemaCompare = Ex
			End Try
		End Try

	End Function


	Private Sub StartBlockExec(ServerToExec As Object)
		Dim AsyncDatabaseMethods As AsyncDatabaseMethods
		AsyncDatabaseMethods = New AsyncDatabaseMethods
		AsyncDatabaseMethods.BeginExecBlock(ExecBlockEx, Block, BlockExec, CType(ServerToExec, clsSQLServerDetails), AddressOf ExecBlockComplete, Nothing)

	End Sub

	Private Sub ExecBlockComplete(r As IAsyncResult)
		'Set the complete flag to true
		booExecBlockComplete = True
	End Sub

	''' <summary>
	''' The wait loops poll this flag. Setting it to True also resets the progress bar to 0.
	''' </summary>
	Public Property Cancel As Boolean
		Get
			Return booCancel
		End Get
		Set(value As Boolean)
			booCancel = value

			If booCancel = True Then
				'Reset the progress bar
				MainForm.SetProgressBar(0)
			End If
		End Set
	End Property

	''' <summary>
	''' Does nothing if the user answers No. Otherwise each engine object is told to cancel before
	''' the flag is set.
	''' </summary>
	Public Sub CancelOperation()
		If RadMessageBox.Show(MainForm, "Are you sure you want to cancel the update database operation?", "Cancel", MessageBoxButtons.YesNo, RadMessageIcon.Question) = Windows.Forms.DialogResult.No Then Exit Sub


		MainForm.btnCancel.Enabled = False

		'A cancellation has been requested, cancel each operation
		If dbSource IsNot Nothing Then dbSource.CancelOperation()

		If dbDest IsNot Nothing Then dbDest.CancelOperation()

		If myWork IsNot Nothing Then myWork.CancelOperation()
		If BlockExec IsNot Nothing Then BlockExec.CancelOperation()

		Cancel = True

		MainForm.btnCancel.Enabled = False

	End Sub

	''' <summary>
	''' Runs on a pool thread. The parameter is unused; the work reads the dbSource and
	''' SourceRegisterEx fields instead.
	''' </summary>
	Private Sub SourceRegister(db As Object)
		'Create a new async database methods class
		Dim AsyncDatabaseMethods As New AsyncDatabaseMethods
		AsyncDatabaseMethods.LoadSnapshotFile(SourceRegisterEx, dbSource, AddressOf RegisterSourceDatabaseComplete, Nothing)
	End Sub

	Private Sub DestRegister(db As Object)
		'Create a new async database methods class
		Dim AsyncDatabaseMethods As New AsyncDatabaseMethods
		AsyncDatabaseMethods.BeginRegisterForSchemaCompare(DestRegisterEx, dbDest, AddressOf RegisterDestDatabaseComplete, Nothing)
	End Sub

	Private Sub BuildDifferences(obj As Object)
		'Create a new async database methods class
		Dim AsyncDatabaseMethods As New AsyncDatabaseMethods
		AsyncDatabaseMethods.BuildFromDifferences(WorkBuildingEx, myWork, Opts, tblDiffs, AddressOf WorkBuildingComplete, Nothing)
	End Sub

	Private Sub WorkBuildingComplete(r As IAsyncResult)
		'Set the complete flag to true
		booWorkBuildingComplete = True
	End Sub

	Private Sub RegisterSourceDatabaseComplete(r As IAsyncResult)
		'Set the complete flag to true
		booSourceComplete = True
	End Sub

	Private Sub RegisterDestDatabaseComplete(r As IAsyncResult)
		'Set the complete flag to true
		booDestComplete = True
	End Sub

	''' <summary>
	''' Supplies the location, port, database and credentials. If it is unset, StartSchemaCompare
	''' returns the resulting exception.
	''' </summary>
	Public Property DatabaseDetails() As clsSQLServerDetails
		Get
			Return objDatabaseDetails
		End Get
		Set(value As clsSQLServerDetails)
			objDatabaseDetails = value
		End Set
	End Property

	Public Property IncludeStoredProcs() As Boolean
		Get
			Return booIncludeStoredProcs
		End Get
		Set(value As Boolean)
			booIncludeStoredProcs = value
		End Set
	End Property


End Class
