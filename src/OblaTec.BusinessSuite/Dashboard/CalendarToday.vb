Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports Nortavex.Controls

Namespace Dashboard
	Public Class CalendarToday
		Inherits OblaTec.BusinessSuite.Recurrences.CalendarView

		Protected Overrides Sub OnLayout()
			MyBase.OnLayout()
			Dim calendar As Nortavex.Controls.Calendar.CalendarControl = Host.Control("Calendar1")
			calendar.ViewMode = Nortavex.Controls.Calendar.CalendarControl.DayMode.Day1
			calendar.TimeScaleMode = Nortavex.Controls.Calendar.CalendarControl.MinuteMode.Time30
			calendar.MenuItemEnabledToday = False
			calendar.MenuItemEnabledViewMode = False
			calendar.MenuItemEnabledFilter = False
			calendar.MenuItemEnabledDelete = False
			calendar.MenuItemEnabledNew = False
		End Sub

    Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
      Select Case True
        Case sender.Name = "Calendar1"
          Select Case True
            Case TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.RefreshingData, TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.RefreshingDataCompleted
              'This handler is necessary because the resulting table of the calendar data is cached!
              'If the filter on the supreior item and the filter on the managed item are not identical,
              'then the resulting table that has to be put in the cache will be different kind of cases
              'BES and when chaching its result, then it will also cache the Table that was used as an 
              'datasource and the data source table is different from the result table thus, the table 
              'used as a data source will become the one of the last case processed.
              'This scenario will cause problems and to avoid it, here we coded a handler
              Dim ee As Nortavex.Controls.Calendar.CalendarControl.RefreshingDataBase = CType(e, Object)
              If ee.Filters <> "" Then ee.Filters &= " AND "
              ee.Filters &= " (Activity_AssignedTo_Personnel_ID=[{CurrentUserID}])"
            Case TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.OnBeforeFilterSelectionChange
              Dim ee As Nortavex.Controls.Calendar.CalendarControl.OnBeforeFilterSelectionChange = CType(e, Object)
              ee.Handled = True
              ee.Cancel = False
            Case TypeOf e Is Nortavex.Controls.Calendar.CalendarControl.OnFilterSelectionChanged
              e.Handled = True
          End Select
      End Select

      If Not e.Handled Then MyBase.OnControlEvent(sender, e)
    End Sub

  End Class
End Namespace
