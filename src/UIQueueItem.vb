' Holds one queued user-interface update: a kind from QueueItemTypeEnum plus either a numeric
' progress value or a text value, optionally with a colour and a
' clsRedgateSchemaCompare.StatusType. Each constructor sets only the fields for its shape, and the
' rest keep their type defaults, such as 0 for ProgValue and Nothing for TextValue.
Imports RedGate.SQLCompare.Engine

Public Class UIQueueItem
	Private _statusType As clsRedgateSchemaCompare.StatusType
	Private _textColour As Color
	Private _textValue As String
	Private _progValue As Long
	Private _type As QueueItemTypeEnum

	''' <summary>
	''' Members start at 1, so an item whose Type was never set reads as 0 and matches none of them.
	''' </summary>
	Enum QueueItemTypeEnum
		ProgressBarValue = 1

		StatusText = 2

		MainWindowLog = 3

		HiddenWindowLog = 4
	End Enum

	Public Sub New(ByVal _Type As QueueItemTypeEnum, ByVal _Value As Long)
		Type = _Type
		ProgValue = _Value
	End Sub

	Public Sub New(ByVal _Type As QueueItemTypeEnum, ByVal _Value As String)
		Type = _Type
		TextValue = _Value
	End Sub

	''' <summary>
	''' Full form carrying colour and status alongside the text; nothing checks that the given Type
	''' suits these extra fields.
	''' </summary>
	Public Sub New(ByVal _Type As QueueItemTypeEnum, ByVal _Value As String, ByVal _Colour As Color, ByVal _StatusType As clsRedgateSchemaCompare.StatusType)
		Type = _Type
		TextValue = _Value
		TextColour = _Colour
		StatusType = _StatusType
	End Sub

	Public Property StatusType() As clsRedgateSchemaCompare.StatusType
		Get
			Return _statusType
		End Get
		Set(ByVal value As clsRedgateSchemaCompare.StatusType)
			_statusType = value
		End Set
	End Property

	Public Property TextColour() As Color
		Get
			Return _textColour
		End Get
		Set(ByVal value As Color)
			_textColour = value
		End Set
	End Property

	Public Property Type() As QueueItemTypeEnum
		Get
			Return _type
		End Get
		Set(ByVal value As QueueItemTypeEnum)
			_type = value
		End Set
	End Property


	Public Property TextValue() As String
		Get
			Return _textValue
		End Get
		Set(ByVal value As String)
			_textValue = value
		End Set
	End Property

	Public Property ProgValue() As Long
		Get
			Return _progValue
		End Get
		Set(ByVal value As Long)
			_progValue = value
		End Set
	End Property

End Class
