' Turns durations into localized text and shifts dates by period units. FormatTimeSpan builds the
' text from the day, hour, minute and second parts of a span, taking each caption from the given
' business item. The AddMinutesToListItems overloads feed it minute counts to build list choices;
' the property overload wraps the list overload and assigns the resulting list to the property.
' CalculateWithPeriodUnits resolves the property's value to an item GUID and moves the date by
' years, months, weeks or days.
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.BusinessObjects
Namespace Common
Public Class DateTimeFunctions

    Public Shared Function FormatTimeSpan(bi As BusinessItem, t As TimeSpan) As String
        Dim sResult As String = ""

        ' A span whose day, hour, minute and second parts are all zero, including one holding only
        ' milliseconds, returns a single space rather than an empty string.
        If t.Days = 0 AndAlso t.Hours = 0 AndAlso t.Minutes = 0 AndAlso t.Seconds = 0 Then
            sResult = " "
        Else
            ' Each unit is added only when it is nonzero, with the singular caption for 1 and the
            ' plural caption above 1; negative parts match neither branch. Example: 90 minutes has
            ' Hours=1 and Minutes=30, giving "1 Hour 30 Minutes" with the captions filled in.
            If t.Days = 1 Then
                sResult = "1 " & bi.GetCaptionByKey("Day")
            ElseIf t.Days > 1 Then
                sResult = t.Days & " " & bi.GetCaptionByKey("Days")
            End If

            If t.Hours = 1 Then
                ' A space is inserted only when text already exists, so the result never starts
                ' with a blank.
                If sResult <> "" Then sResult = sResult & " "
                sResult = sResult & "1 " & bi.GetCaptionByKey("Hour")
            ElseIf t.Hours > 1 Then
                If sResult <> "" Then sResult = sResult & " "
                sResult = sResult & t.Hours & " " & bi.GetCaptionByKey("Hours")
            End If

            If t.Minutes = 1 Then
                If sResult <> "" Then sResult = sResult & " "
                sResult = sResult & "1 " & bi.GetCaptionByKey("Minute")
            ElseIf t.Minutes > 1 Then
                If sResult <> "" Then sResult = sResult & " "
                sResult = sResult & t.Minutes & " " & bi.GetCaptionByKey("Minutes")
            End If

            If t.Seconds = 1 Then
                If sResult <> "" Then sResult = sResult & " "
                sResult = sResult & "1 " & bi.GetCaptionByKey("Second")
            ElseIf t.Seconds > 1 Then
                If sResult <> "" Then sResult = sResult & " "
                sResult = sResult & t.Seconds & " " & bi.GetCaptionByKey("Seconds")
            End If
        End If

        Return sResult
    End Function

    Public Shared Sub AddMinutesToListItems(bi As BusinessItem, ByVal l As ListItems, a() As Integer)
        For n As Integer = 0 To a.Length - 1
            ' Each minute count is added to the list together with its formatted duration, e.g.
            ' 1440 becomes "1 Day".
            l.Add(a(n), FormatTimeSpan(bi, TimeSpan.FromMinutes(a(n))))
        Next
    End Sub

    Public Shared Sub AddMinutesToListItems(businessProperty As BusinessProperty, ByVal a() As Integer)
        Dim l As New ListItems
        ' A fresh list replaces the property's existing list items instead of extending them.
        AddMinutesToListItems(businessProperty.BusinessItem, l, a)
        businessProperty.ListItems = l
    End Sub

    ''' <summary>
    ''' Shortcut for adding: single, double or treble period to a DateTime
    ''' </summary>
    ''' <param name="dt">DateTime which should be a period in the future</param>
    ''' <param name="i">Period count: single, twice, treble ...</param>
    ''' <param name="bp">BusinessProperty list item referring to a period unit (Year, Month, Week or Day)</param>
    Public Shared Function CalculateWithPeriodUnits(ByVal dt As DateTime, ByVal i As Integer, ByVal bp As BusinessProperty, Optional back As Boolean = False) As DateTime
        Try
            ' The date comes back unchanged for the minimum date, a missing property, a zero unit
            ' value or a zero count.
            If dt = DateTime.MinValue OrElse bp Is Nothing OrElse CLng(bp.Value) = 0 OrElse i = 0 Then
                Return dt
            End If
            ' Negating the count lets the same unit arithmetic move into the past.
            If back Then i = i * -1

            ' The property value is an item ID whose GUID selects the unit. An unrecognised GUID
            ' falls through and returns dt unchanged, and so does any exception, such as a date
            ' pushed out of range.
            Select Case OblaTec.BW2Browser.Portal.CurrentInstance.GetItemGUIDbyID(CLng(bp.Value))
                'Jaar
                Case "768d449b-c60e-4c85-91cc-f6747a0c1a39"
                    Return dt.AddYears(i)
                    'Maand
                Case "f32a6fe1-4773-49cb-83a0-1d46019bbc07"
                    Return dt.AddMonths(i)
                    'Week
                Case "e5ca3e52-bf1c-4cd5-9ecf-c93200706c39"
                    ' A week counts as seven days, so i=2 adds 14 days.
                    Return dt.AddDays(7 * i)
                    'Dag
                Case "4958518a-039e-4bca-bbb7-15a852eba0c1"
                    Return dt.AddDays(i)
            End Select
            Return dt
        Catch ex As Exception
            Return dt
        End Try
    End Function
End Class
End Namespace
