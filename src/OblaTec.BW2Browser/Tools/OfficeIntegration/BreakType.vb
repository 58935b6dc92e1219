' Ten break kinds, numbered by default from Column = 0 through TextWrapping = 9.
Namespace Tools.OfficeIntegration
	Public Enum BreakType
		Column
		Line
		LineClearLeft
		LineClearRight
		Page
		SectionContinuous
		SectionEvenPage
		SectionNextPage
		SectionOddPage
		TextWrapping
	End Enum
End Namespace
