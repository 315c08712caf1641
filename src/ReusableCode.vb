Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Public Class ReusableCode

	Public Const strLongDateAndTimeFormat As String = "dddd, d MMMM yyyy h:mm tt"
	Public Const strLongDateFormat As String = "dddd, d MMMM yyyy"
	Public Const strSQLDateAndTime As String = "yyyy-MM-dd HH:mm:ss"
	Public Const strRTFFormat As String = "yyyy.MMM.dd"
	Public Const strFileSaveFormat As String = "dddd d MMMM yyyy h mm tt"

	''' <summary>
	''' Only DBNull is replaced; Nothing is returned unchanged.
	''' </summary>
	Shared Function ChopNull(obj As Object, objDefault As Object) As Object
		'This function checks the state of a value and if it is DBNull, returns and alternative value
		If IsDBNull(obj) Then
			Return objDefault
		Else
			Return obj
		End If
	End Function

	''' <summary>
	''' For example, 14:30 today gives "Today at 2:30 PM". Dates other than today, tomorrow or
	''' yesterday use strLongDateAndTimeFormat.
	''' </summary>
	Shared Function FriendlyDateString(datPassed As DateTime) As String
		'A function to convert a .NET DateTime object into a 
		'user-friendly date format
		Dim booIsToday As Boolean
		Dim booIsTomorrow As Boolean
		Dim booIsYesterday As Boolean

		If datPassed.Date = Now.Date Then
			'Date is today
			booIsToday = True
		End If

		If datPassed.Date = DateAdd(DateInterval.Day, 1, Now).Date Then
			'Date is tommorow
			booIsTomorrow = True
		End If

		If datPassed.Date = DateAdd(DateInterval.Day, -1, Now).Date Then
			'Date is yesterday
			booIsYesterday = True
		End If


		If booIsToday Then
			'Date is today
			Return "Today at " & datPassed.ToString("h:mm tt")

		ElseIf booIsTomorrow Then
			'Date is tommorow
			Return "Tomorrow at " & datPassed.ToString("h:mm tt")

		ElseIf booIsYesterday Then
			'Date is yesterday
			Return "Yesterday at " & datPassed.ToString("h:mm tt")

		Else
			'It's an 'ordinary' day. :-)
			Return datPassed.ToString(strLongDateAndTimeFormat)
		End If

	End Function

	''' <summary>
	''' Spins instead of sleeping and pumps messages throughout, so event handlers such as Cancel
	''' can run inside this call.
	''' </summary>
	Shared Sub Wait(Milliseconds As Long)
		'First, get the current tick count
		Dim lngTickCount As Long = Environment.TickCount

		'Check the elapsed time
		Do Until (Environment.TickCount - lngTickCount) >= Milliseconds
			'Let other buttons, etc. be clicked
			Application.DoEvents()
		Loop

	End Sub

	Enum TimePositionEnum
		InThePast = 0
		InTheFuture = 1
		Present = 2
	End Enum

	''' <summary>
	''' DateDiff counts interval boundaries crossed. With Day, 23:59 today compared with 00:01
	''' tomorrow gives InTheFuture.
	''' </summary>
	Shared Function TimeState(datToEvaluate As DateTime, CompareBy As Microsoft.VisualBasic.DateInterval) As TimePositionEnum
		Select Case DateDiff(CompareBy, Now, datToEvaluate)
			Case Is > 0
				'The event is in the future
				Return TimePositionEnum.InTheFuture

			Case Is < 0
				'The event is in the past
				Return TimePositionEnum.InThePast

			Case 0
				'The event is happening now
				Return TimePositionEnum.Present

		End Select

	End Function

	Shared Function BooToInt(boo As Boolean) As Integer
		' True is -1 in Visual Basic, so this gives 1 for True and 0 for False.
		Return boo * -1
	End Function

	''' <summary>
	''' Brings a form to the front
	''' </summary>
	Shared Sub BringMeToFront(Form As Form)
		Try
			'Bring me to front
			Dim lHwnd As IntPtr = Form.Handle

                ' A zero handle is skipped rather than passed to SetForegroundWindow.
                If Not lHwnd.Equals(IntPtr.Zero) Then
                    Win32Helper.SetForegroundWindow(lHwnd)
                End If

		Catch ex As Exception
			MsgBox(ex.Message)
		End Try


	End Sub

	''' <summary>
	''' The process used to start a specific executable
	''' </summary>
	Private WithEvents NewProcess As Process

	Private Sub NewProcess_Exited(sender As Object, e As EventArgs) Handles NewProcess.Exited
	End Sub

	Private NotInheritable Class Win32Helper
		<DllImport("user32.dll", EntryPoint:="SetForegroundWindow", SetLastError:=True, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Unicode)>
		Public Shared Function SetForegroundWindow(handle As IntPtr) As Boolean
		End Function
		<DllImport("user32.dll", EntryPoint:="ShowWindow", SetLastError:=True, CallingConvention:=CallingConvention.StdCall, CharSet:=CharSet.Unicode)>
        Public Shared Function ShowWindow(handle As IntPtr, nCmd As Integer) As Boolean

        End Function
    End Class
End Class 'ReusableCode
