' Manages a per-item yearly budget record. A new record gets a selectable year range and defaults
' to the current year, or to the year after the item's latest budget when the current year is
' already taken. UI sync warns about a duplicate item/year pair and fills hours per day from the
' item's work calendar. Changing the day budgets or the hours recomputes the hour budgets.
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Personnels

Public Class PersonnelBudget
	Inherits BusinessSuiteBase

	Protected Overrides Sub OnCreate()
		MyBase.OnCreate()
		Dim CurrentYear As Integer = Date.Today.Year
		' An existing record keeps its year read-only; only a new one gets the list.
		If Me.ID = 0 Then
			Me.Properties("ItemBudget_Year").ListStrict = False
			Dim lst As New OblaTec.BW2Browser.Tools.ListItems(False)
			' Offers eight years. For example, in 2024 the list runs from 2022 to 2029, with 2024
			' selected.
			For x As Integer = CurrentYear - 2 To CurrentYear + 5
				Dim li As New OblaTec.BW2Browser.Tools.ListItem(CStr(x), CStr(x), lst)
				li.Selected = (x = CurrentYear)
				lst.Add(li)
			Next
			Me.Properties("ItemBudget_Year").ListItems = lst
		Else
			Me.Properties("ItemBudget_Year").ReadOnly = True
		End If
	End Sub

	Protected Overrides Sub OnLayoutComplete()
		MyBase.OnLayoutComplete()
		' Falls back to the current year when no year has been set yet.
		If Me.ID = 0 AndAlso CInt(Me.Properties.Item("ItemBudget_Year").ManagedValue) = 0 Then
			Dim CurrentYear As Integer = Date.Today.Year
			Me.Properties.Item("ItemBudget_Year").ManagedValue = CurrentYear
		End If
		Try
			If Me.ID = 0 Then
				Dim currentItemID As Integer = CInt(CLng(Me.Properties("ItemBudget_Item_ID").Value))
				Dim currentItemYear As Integer = Me.Properties("ItemBudget_Year").Value
				' The first query returns the year when this item already has a budget for it,
				' otherwise 0; the second returns the item's highest budget year.
				Dim result As Object() = Portal.GetSQLValues("SELECT ItemBudget_Year FROM terpItemsBudgets WHERE ItemBudget_Item_ID=" & currentItemID & " AND ItemBudget_Year=" & currentItemYear,
						"SELECT MAX(ItemBudget_Year) FROM terpItemsBudgets WHERE ItemBudget_Item_ID=" & currentItemID)
				' For example, when 2024 is taken and the latest year is 2026, the year becomes
				' 2027. Any failure in the Try keeps the earlier year.
				If result.Length = 2 AndAlso CInt(result(0)) <> 0 AndAlso CInt(result(1)) <> 0 Then
					Me.Properties.Item("ItemBudget_Year").ManagedValue = CInt(result(1)) + 1
				End If
			End If
		Catch ex As Exception
		End Try
	End Sub

	Protected Overrides Sub OnSyncUIState(reason As OblaTec.BW2Browser.BusinessObjects.BusinessProperty)
		If reason IsNot Nothing Then
			' Re-checks for a duplicate only when the year or the item changed.
			If reason.Name = "ItemBudget_Year" OrElse reason.Name = "ItemBudget_Item_ID" Then
				If Not Me.Properties.Item("ItemBudget_Year").IsEmpty AndAlso Not Me.Properties.Item("ItemBudget_Item_ID").IsEmpty Then
					Dim currentItemYear As Integer = Me.Properties("ItemBudget_Year").Value
					Dim currentItemID As Integer = CInt(CLng(Me.Properties("ItemBudget_Item_ID").Value))
					If CInt(Portal.GetSQLValue("SELECT ItemBudget_Year FROM terpItemsBudgets WHERE ItemBudget_Item_ID=" & currentItemID & " AND ItemBudget_Year=" & currentItemYear)) <> 0 Then
						' Shows the "already used" message under the ItemBudget_Year key, and the
						' Else removes it once the pair is free.
						Host.AddHistoryEntry("ItemBudget_Year", _
											 Me.GetCaptionByKey("ItemBudget_Year_AlreadyUsed"), _
											 "msgbox1", 0, "", True, 0, 0)
					Else
						Host.RemoveHistoryEntry("ItemBudget_Year")
					End If
				Else
					Host.RemoveHistoryEntry("ItemBudget_Year")
				End If
			End If
		End If
		' A sync with no triggering property fills hours per day only for a new record whose value
		' is still 0.
		If Me.ID = 0 AndAlso reason Is Nothing Then
			If CDec(Me.Properties("ItemBudget_HoursPerDay").Value) = 0 Then
				Dim currentItemYear As Integer = Me.Properties("ItemBudget_Year").Value
				Dim currentItemID As Integer = CInt(CLng(Me.Properties("ItemBudget_Item_ID").Value))
				' Picks the latest work calendar for the item that starts on or before January 1
				' of the budget year.
				Dim defaultWorkCalendarID As Long = Portal.GetSQLValue("SELECT TOP 1 ItemWorkCalendar_WorkCalendar_ID FROM terpItemsWorkCalendars WHERE ItemWorkCalendar_Item_ID=" & currentItemID & " AND ItemWorkCalendar_DateStart<=" & BusinessProperty.GetTimeStamp(New Date(currentItemYear, 1, 1), DateFormat.ShortDate) & " ORDER BY ItemWorkCalendar_DateStart DESC")
				Me.Properties.Item("ItemBudget_HoursPerDay").ManagedValue = Portal.Cache.GetItemDecimal(defaultWorkCalendarID, "[{WorkCalendar_HoursPerDay}]")
			End If
		End If
	End Sub

	Protected Overrides Sub OnPropertyChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, OldValue As Object)
		MyBase.OnPropertyChanged(sender, OldValue)
		Select Case sender.Name
			Case "ItemBudget_HoursPerDay"
				Me.UpdateBudgets()
			Case "ItemBudget_Budget01", "ItemBudget_Budget02"
				Me.UpdateBudgets()
		End Select
	End Sub

	Private Sub UpdateBudgets()
		' Each hour budget is a day budget times hours per day; for example, 20 days × 8 hours
		' gives 160.
		Me.Properties.Item("ItemBudget_Budget03").ManagedValue = CDec(Me.Properties.Item("ItemBudget_Budget01").Value) * CDec(Me.Properties.Item("ItemBudget_HoursPerDay").Value)
		Me.Properties.Item("ItemBudget_Budget04").ManagedValue = CDec(Me.Properties.Item("ItemBudget_Budget02").Value) * CDec(Me.Properties.Item("ItemBudget_HoursPerDay").Value)
	End Sub

End Class

End Namespace
