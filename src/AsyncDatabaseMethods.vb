Option Explicit On
Imports RedGate.SQLCompare.Engine
Imports RedGate.Shared.SQL
Imports RedGate.Shared.SQL.ExecutionBlock

Imports RedGate.Shared.Utils.IO
Imports RedGate.SQLCompare.UI

''' <summary>
''' Each instance tracks one operation. The Begin-style methods do their work on the calling
''' thread, then set the wait handle and invoke the callback. Errors are not thrown; they are
''' handed back through the ByRef exception argument.
''' </summary>
Public Class AsyncDatabaseMethods
	Implements IAsyncResult

#Region "IAsyncResult Implemention"

	' Used to allow your callers to Sleep on a WaitHandle and be awoken when the async operation is complete.
	' This is a manual reset event, so the state will persist until it is reset. It has nothing to do with the callback.
	Private _waitHandle As New Threading.ManualResetEvent(False)

	' A reference to your AsyncCallback method, so that we can Invoke it after setting the _waitHandle
	Private _callback As AsyncCallback

	''' <summary>
	''' Set again by every operation method, so an instance reports the state of the call made
	''' last.
	''' </summary>
	Private _userState As Object

	Public ReadOnly Property AsyncState() As Object Implements IAsyncResult.AsyncState
		Get
			Return _userState
		End Get
	End Property

	Public ReadOnly Property AsyncWaitHandle() As System.Threading.WaitHandle Implements IAsyncResult.AsyncWaitHandle
		Get
			Return _waitHandle
		End Get
	End Property

	Public ReadOnly Property CompletedSynchronously() As Boolean Implements IAsyncResult.CompletedSynchronously
		Get
			' Always False, even though each method finishes its work before it returns.
			Return False
		End Get
	End Property

	Public ReadOnly Property IsCompleted() As Boolean Implements IAsyncResult.IsCompleted
		Get
			' When the handle is not yet set, this blocks the caller for up to 10 ms before
			' returning False.
			Return _waitHandle.WaitOne(10, False)
		End Get
	End Property
#End Region

	''' <summary>
	''' A failure is reported by setting PstEx before the callback runs, so a caller woken by
	''' the callback already sees the exception.
	''' </summary>
	Public Function LoadSnapshotFile(ByRef PstEx As Exception, ByRef pstDatabase As Database, callback As AsyncCallback, State As Object) As Boolean
		_callback = callback
		_userState = State

		Try
			Dim SnapShotFile As String
			' The snapshot is found through the application's base directory, so the working
			' directory the program was started from does not matter.
			SnapShotFile = AppDir() & "Snapshot.snp"

			'Load Target database platform
			pstDatabase.LoadFromDisk(SnapShotFile, False)

			'Store the date the snapshot was created
			SharedInfo.datSnapshotCreated = pstDatabase.DateScripted
			Return True

		Catch ex As Exception
			PstEx = ex
			Return False
		Finally
			' Let the caller know we are finished by setting the async state to completed
			' and calling their callback if they supplied one.
			_waitHandle.Set()
			If _callback IsNot Nothing Then
				_callback(Me)
			End If
		End Try

	End Function

	''' <summary>
	''' Used to execute the ExecBlock method asynchronously
	''' </summary>
	''' <param name="PstBlock">The ExecutionBlock object to execute</param>
	''' <param name="S">The target server and authentication details</param>
	''' <param name="callback">The callback function to be called on completion</param>
	''' <param name="State">The state object that is passed to the callback function</param>
	Public Sub BeginExecBlock(ByRef PstEx As Exception, ByRef PstBlock As ExecutionBlock, ByRef BlockExec As BlockExecutor, S As clsSQLServerDetails, callback As AsyncCallback, State As Object)
		_callback = callback
		_userState = State

		Try

			'Save the script 
			Dim BlockSaver As New BlockSaver(AppDir() & "output.sql", EncodingType.UTF8Encoding, PstBlock)
			' The script is saved before execution starts, so a copy exists even when
			' execution then fails or is cancelled.
			BlockSaver.SaveToFile()


			'Start executing the block
			If S.UseIntegratedSecurity Then
				' When a port is used it follows the server after a comma, for example
				' location db01 with port 1433 gives "db01,1433".
				BlockExec.ExecuteBlock(PstBlock, S.Location & IIf(S.IncludePort, "," & S.Port, ""), S.Database)
			Else
				BlockExec.ExecuteBlock(PstBlock, S.Location & IIf(S.IncludePort, "," & S.Port, ""), S.Database, False, S.UserName, S.Password)
			End If

		Catch ex As Exception
			PstEx = ex
			'Store the command that was being executed
			Try
				' Cleared first so that, if reading LastCommandText fails, text from an
				' earlier run is not left behind.
				SharedInfo.strCallingSQL = ""
				SharedInfo.strCallingSQL = BlockExec.LastCommandText
			Catch

			End Try
		Finally
			' Let the caller know we are finished by setting the async state to completed
			' and calling their callback if they supplied one.
			_waitHandle.Set()
			If _callback IsNot Nothing Then
				_callback(Me)
			End If
		End Try

	End Sub

	''' <summary>
	''' Registers a database in an async manner 
	''' </summary>
	''' <param name="db">The database object to be registered</param>
	''' <param name="callback">The callback function to be called on completion</param>
	''' <param name="state">The state object that is passed to the callback function</param>
	Public Sub BeginRegisterForSchemaCompare(ByRef PstEx As Exception, ByRef db As Database, callback As AsyncCallback, state As Object)
		_callback = callback
		_userState = state
		Try
			db.Register(db.ConnectionProperties, Options.Default)
		Catch ex As Exception
			PstEx = ex
		Finally
			' Let the caller know we are finished by setting the async state to completed
			' and calling their callback if they supplied one.
			_waitHandle.Set()
			If _callback IsNot Nothing Then
				_callback(Me)
			End If
		End Try
	End Sub

	''' <summary>
	''' Registers a database in an async manner 
	''' </summary>
	''' <param name="db">The database object to be registered</param>
	''' <param name="callback">The callback function to be called on completion</param>
	''' <param name="state">The state object that is passed to the callback function</param>
	Public Sub BeginRegisterForDataCompare(ByRef PstEx As Exception, ByRef db As Database, callback As AsyncCallback, state As Object)
		_callback = callback
		_userState = state
		Try
			db.RegisterForDataCompare(db.ConnectionProperties, Options.Default)
		Catch ex As Exception
			PstEx = ex
		Finally
			' Let the caller know we are finished by setting the async state to completed
			' and calling their callback if they supplied one.
			_waitHandle.Set()
			If _callback IsNot Nothing Then
				_callback(Me)
			End If
		End Try
	End Sub

       Public Sub BuildFromDifferences(ByRef PstEx As Exception, ByRef Work As Work, Options As Options, ByRef Diffs As Differences, callback As AsyncCallback, state As Object)
           _callback = callback
           _userState = state
           Try
               ' As in the other methods, the caller's field passed ByRef as PstEx receives the
               ' exception directly.
               Work.BuildFromDifferences(Diffs, Options, True)
           Catch ex As Exception
               PstEx = ex
           Finally
               ' Let the caller know we are finished by setting the async state to completed
               ' and calling their callback if they supplied one.
               _waitHandle.Set()
               If _callback IsNot Nothing Then
                   _callback(Me)
               End If
           End Try
       End Sub

End Class
