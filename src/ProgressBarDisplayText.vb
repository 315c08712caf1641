''' <summary>
''' Chooses whether PercentageProgressBar labels its fill as a whole percentage or shows CustomText.
''' </summary>
Public Enum ProgressBarDisplayText
	Percentage = 0
	CustomText = 1
End Enum
