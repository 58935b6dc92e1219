' Fills a computed weekday column in the recurrence overview grid. Whenever the TGRecurrences grid
' refreshes its data, each row's stored weekday pattern byte is turned into a string of localized
' short weekday captions. That string is written to the row's Runtime_WeekdayPattern column.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.BusinessObjects.Collections
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Forms.DesignPattern
Imports Nortavex.Business.Recurrence

Namespace Recurrences

  Public Class OverviewRecurrences
    Inherits BusinessSuiteBase

    Protected Overrides Sub OnControlEvent(ByVal sender As OblaTec.BW2Browser.Forms.Control, ByVal e As OblaTec.BW2Browser.Forms.ControlEventArg)
      If sender.Name = "TGRecurrences" Then
        If TypeOf e Is TreeGrid.RefreshingData Then
          With DirectCast(e, TreeGrid.RefreshingData)
            ' Every row is rewritten on each refresh. CByte requires the stored pattern to fit in
            ' a byte.
            For iRow As Integer = 0 To .Table.RowCount - 1
              .Table.SetValue(iRow, "Runtime_WeekdayPattern", GetSelectedWeekdays(CByte(.Table.GetValue(iRow, "Recurrence_WeekdayPattern"))))
            Next
          End With
        End If
      End If
    End Sub

    Private Function GetSelectedWeekdays(ByVal WeekdayPattern As Byte) As String
      Dim strWeekdays As String = ""

      ' Captions are appended in the order the collection enumerates its days, with no separator.
      ' A pattern that selects no days gives an empty string.
      Dim Weekdays As DayOfWeekCollection = New DayOfWeekCollection(WeekdayPattern)
      For Each weekday As DayOfWeek In Weekdays

        Select Case weekday
          Case DayOfWeek.Monday
            strWeekdays = strWeekdays & GetCaptionByKey("MondayShort")
          Case DayOfWeek.Tuesday
            strWeekdays = strWeekdays & GetCaptionByKey("TuesdayShort")
          Case DayOfWeek.Wednesday
            strWeekdays = strWeekdays & GetCaptionByKey("WednesdayShort")
          Case DayOfWeek.Thursday
            strWeekdays = strWeekdays & GetCaptionByKey("ThursdayShort")
          Case DayOfWeek.Friday
            strWeekdays = strWeekdays & GetCaptionByKey("FridayShort")
          Case DayOfWeek.Saturday
            strWeekdays = strWeekdays & GetCaptionByKey("SaturdayShort")
          Case DayOfWeek.Sunday
            strWeekdays = strWeekdays & GetCaptionByKey("SundayShort")
        End Select

      Next

      Return strWeekdays
    End Function
  End Class

End Namespace
