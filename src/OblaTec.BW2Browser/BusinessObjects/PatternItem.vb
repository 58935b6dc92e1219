' Keeps a pattern's stream solution GUID equal to its own solution GUID and refuses to save a
' pattern whose name clashes with another pattern's. Names are compared trimmed and without regard
' to case, and the item itself is excluded by GUID.
Imports System.Globalization
Imports OblaTec.BW2Browser.Infos

Namespace BusinessObjects
Public Class PatternItem
	Inherits OverridableBusinessItem

	Protected Overrides Sub OnCreate()
		If CStr(Properties.Item("Stream_BusinessSolution_Guid").Value) = "" Then
			Properties.Item("Stream_BusinessSolution_Guid").Value = Properties.Item("BusinessSolutionGUID").Value
		End If
	End Sub

	Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
		' Overwritten on every save, so a different stream solution set after OnCreate does not
		' persist.
		Properties.Item("Stream_BusinessSolution_Guid").Value = Properties.Item("BusinessSolutionGUID").Value
		Dim itemID As Long = CLng(Properties.Item("BusinessItem_ID").Value)
		Dim isExisting As Boolean = (itemID <> 0)
		Dim patternName As String = CStr(Properties.Item("Name").Value).Trim().ToLower(CultureInfo.InvariantCulture)
		' Existing items check only the patterns GetItemPatterns returns for their ID; new items
		' check every pattern in the same solution. With "Invoice " saved, a new "invoice" in that
		' solution throws.
		If isExisting Then
			Dim itemPatterns As Hashtable = Portal.PatternInfos.GetItemPatterns(itemID)
			If Not itemPatterns Is Nothing Then
				If itemPatterns.Count > 0 Then
					For Each entry As DictionaryEntry In itemPatterns
						Dim info As PatternInfo = DirectCast(entry.Value, PatternInfo)
						If String.Equals(info.Name.Trim(), patternName, StringComparison.InvariantCultureIgnoreCase) AndAlso info.GUID <> Me.GUID Then
							' The save is stopped by this exception, and the cancel flag is not
							' used.
							Throw New BW2InvalidPatternNameException("BW2InvalidPatternNamePrompt")
						End If
					Next
				End If
			End If
		Else
			Dim solutionGUID As String = CStr(Properties.Item("BusinessSolutionGUID").Value)
			For I As Integer = 0 To Portal.PatternInfos.Count() - 1
				Dim info As PatternInfo = Portal.PatternInfos.GetItem(I)
				If info.BusinessSolutionGUID = solutionGUID AndAlso String.Equals(info.Name.Trim(), patternName, StringComparison.InvariantCultureIgnoreCase) AndAlso info.GUID <> Me.GUID Then
					Throw New BW2InvalidPatternNameException("BW2InvalidPatternNamePrompt")
				End If
			Next
		End If
	End Sub

End Class
End Namespace
