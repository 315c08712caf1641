Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Partial Class PercentageProgressBar
    Inherits ProgressBar

	'there's a problem on single-CPU machines where, presumably, one process
	'leaves the windows themes in some kind of confused state.
	<DllImport("uxtheme.dll", EntryPoint:="SetWindowTheme")> _
	Private Shared Function SetWindowTheme(ByVal hWnd As IntPtr, ByVal appname As String, ByVal idlist As String) As Integer
	End Function

	''' <summary>
	''' Each step swallows its own exceptions, so a failing theme call never stops the base handler
	''' from running.
	''' </summary>
	Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
		Try
			If WindowsThemesEnabled Then

				SetWindowTheme(Handle, "", "")
			End If
		Catch ex As Exception

		End Try

		Try
			MyBase.OnHandleCreated(e)
		Catch ex As Exception

		End Try

	End Sub

	Private _windowsThemesEnabled As Boolean

	Public Property WindowsThemesEnabled() As Boolean
		Get
			Return _windowsThemesEnabled
		End Get
		Set(ByVal value As Boolean)
			_windowsThemesEnabled = value
		End Set
	End Property

	''' <summary>
	''' Лейбл в прогрессбаре отображать в процентах или в произвольном тексте (задается вручную через свойство <see cref="CustomText"/>)
	''' </summary>
	Public Property DisplayStyle() As ProgressBarDisplayText
		Get
			Return m_DisplayStyle
		End Get
		Set(ByVal value As ProgressBarDisplayText)
			m_DisplayStyle = value
		End Set
	End Property
	Private m_DisplayStyle As ProgressBarDisplayText

	''' <summary>
	''' Если свойство <see cref="DisplayStyle"/> установлено в значение <see cref="ProgressBarDisplayText.CustomText"/>,
	''' то лейбл в прогрессбаре будет таким, какой задан в этом свойстве
	''' </summary>
	Public Property CustomText() As String
		Get
			Return m_CustomText
		End Get
		Set(ByVal value As String)
			m_CustomText = value
		End Set
	End Property
	Private m_CustomText As String

	Public Sub New()
		' This call is required by the Windows Form Designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		OSFeature.Feature.GetVersionPresent(OSFeature.Themes)
		' Read once at construction; a later change in visual styles is not followed unless this
		' property is set.
		WindowsThemesEnabled = Application.RenderWithVisualStyles

		Try
			' UserPaint makes OnPaint below draw the whole bar instead of the native control.
			SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)
		Catch ex As Exception

		End Try
	End Sub

	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
		Dim rect As Rectangle = ClientRectangle
		Dim g As Graphics = e.Graphics

		Dim fontBrush As Brush = Brushes.Black
		' With Maximum at 0 the division gives NaN or infinity, and CDec throws. For example,
		' Value 30 of Maximum 200 gives 0.15.
		Dim progressPercent As Decimal = CDec(CSng(Value) / CSng(Maximum))
		Dim text As String

		' Draw the background
		Try
			If WindowsThemesEnabled Then
				ProgressBarRenderer.DrawHorizontalBar(g, rect)
			Else
				' White text is used only when unthemed and more than half filled, so it stays
				' readable on the dark fill.
				If progressPercent > 0.5 Then
					fontBrush = Brushes.White
				End If
			End If
		Catch ex As Exception

		End Try


		' The themed frame is three pixels wide, and the plain frame is one.
		If WindowsThemesEnabled Then
			'remove the last pixel of the frame
			rect.Inflate(-3, -3)
		Else
			rect.Inflate(-1, -1)
		End If

		' Calculate the width of the fill
		If Value > 0 Then
			' Draw the fill
			Dim fillRect As New Rectangle(rect.X, rect.Y, CInt(CSng(Value) / CSng(Maximum) * rect.Width), rect.Height)

			' Fill width is Value over Maximum of the inset width; 50 of 100 on a 624-pixel inset
			' gives 312.
			Try
				If WindowsThemesEnabled Then

					ProgressBarRenderer.DrawHorizontalChunks(g, fillRect)
				Else
					Using fillBrush As New SolidBrush(Color.FromArgb(10, 36, 106))
						e.Graphics.FillRectangle(fillBrush, fillRect)
					End Using
				End If
			Catch ex As Exception

			End Try
		End If

		If DisplayStyle = ProgressBarDisplayText.Percentage Then
			' Value as a share of Maximum; 50 of 200 shows 25%.
			text = CInt(progressPercent * 100).ToString() + "%"
		Else
			text = CustomText
		End If

		' Draw the percentage text
		Using ft As Font = New Font("Tahoma", 10, FontStyle.Regular)
			Dim len As SizeF = g.MeasureString(text, ft)
			' x is centred within the inset width measured from zero, and y within the full
			' control height.
			Dim location As New Point(Convert.ToInt32((rect.Width / 2) - (len.Width / 2)), CInt((Height / 2) - (len.Height / 2)))
			g.DrawString(text, ft, fontBrush, location)

		End Using
	End Sub


End Class
