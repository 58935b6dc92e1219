' Builds a case-insensitive table of invoice-period placeholders once in the constructor, from a
' start date, an end date, a free text and a culture. It then substitutes them into plain strings,
' into RTF strings, into every normal string property of a business item, or into every string
' column of a table. The item and table methods both go through ReplaceAboPeriodPlaceholders, so
' they share the same replacement table and rules.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools

Namespace Sales.Documents
    Public Class ReplaceAbonnementPlaceholderService
        ' create replacements
        Private ReadOnly Replacements As IDictionary(Of String, String)
        Private ReadOnly Property Text As String
        Private ReadOnly Property PeriodStart As Date
        Private ReadOnly Property PeriodEnd As Date
        Private ReadOnly Property DocumentCulture As CultureInfo

        Public Sub New(ByVal periodStart As Date, ByVal periodEnd As Date, ByVal text As String, ByVal documentCulture As CultureInfo)
            _Text = text
            _PeriodStart = periodStart
            _PeriodEnd = periodEnd
            _DocumentCulture = documentCulture

            ' Keys compare ignoring case. Each key includes its closing brackets, so
            ' InvoicePeriodDate cannot match inside InvoicePeriodDateRange.
            Replacements = New Dictionary(Of String, String)((StringComparer.InvariantCultureIgnoreCase))
            Replacements("[{InvoicePeriodDate}]") = periodStart.ToString("dd.MM.yyyy", documentCulture)
            ' normal month name (Januar - Dezember)
            Replacements("[{InvoicePeriodMonth}]") = periodStart.ToString("MMMM", documentCulture)
            ' The year is formatted without the document culture, unlike the date and month
            ' values.
            Replacements("[{InvoicePeriodYear}]") = periodStart.ToString("yyyy")

            Replacements("[{InvoicePeriodEndDate}]") = periodEnd.ToString("dd.MM.yyyy", documentCulture)
            ' normal month name (Januar - Dezember)
            Replacements("[{InvoicePeriodEndMonth}]") = periodEnd.ToString("MMMM", documentCulture)
            Replacements("[{InvoicePeriodEndYear}]") = periodEnd.ToString("yyyy")

            Replacements("[{InvoicePeriodDateRange}]") = periodStart.ToString("dd.MM.yyyy", documentCulture) & "-" & periodEnd.ToString("dd.MM.yyyy", documentCulture)
            ' normal month and year name. If start and end month is the same the month display once
            If periodStart.Month <> periodEnd.Month OrElse periodStart.Year <> periodEnd.Year Then
                Replacements("[{InvoicePeriodMonthRange}]") =
                    Replacements("[{InvoicePeriodMonth}]") & "-" & Replacements("[{InvoicePeriodEndMonth}]")
            Else
                Replacements("[{InvoicePeriodMonthRange}]") = Replacements("[{InvoicePeriodMonth}]")
            End If
            ' if start and end year is the same the year display once
            If periodStart.Year <> periodEnd.Year Then
                Replacements("[{InvoicePeriodYearRange}]") =
                    Replacements("[{InvoicePeriodYear}]") & "-" & Replacements("[{InvoicePeriodEndYear}]")
            Else
                Replacements("[{InvoicePeriodYearRange}]") = Replacements("[{InvoicePeriodYear}]")
            End If
            ' text
            Replacements("[{InvoicePeriodText}]") = text
        End Sub

        ''' <summary>
        ''' Null or empty text is returned unchanged. RTF text is handed to TextConverter with the
        ''' whole table. Plain text without "[{" is returned without any replace pass.
        ''' </summary>
        Public Function ReplaceAboPeriodPlaceholders(ByVal text As String) As String
            If String.IsNullOrEmpty(text) Then
                Return text
            End If

            If text.StartsWith("{\rtf") Then
                text = TextConverter.ReplaceTextInRTF(text, Replacements)
                Return text
            End If

            If Not text.IndexOf("[{") >= 0 Then
                Return text
            End If

            For Each replacement As KeyValuePair(Of String, String) In Replacements
                ' VB Replace with CompareMethod.Text matches placeholders in any letter case, in
                ' step with the dictionary's comparer.
                text = Replace(text, replacement.Key, replacement.Value, Compare:=CompareMethod.Text)
            Next

            Return text
        End Function

        ''' <summary>
        ''' Only string properties with normal content type are rewritten, and the value goes
        ''' through ManagedValue so the item registers the change.
        ''' </summary>
        Public Sub ReplaceItemAboPeriod(ByVal bi As BusinessItem)
            For Each bp As BusinessProperty In bi.Properties.GetProperties
                If bp.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tString AndAlso bp.ContentType = Infos.PropertyInfo.ContentType.ctNormal Then
                    bp.ManagedValue = ReplaceAboPeriodPlaceholders(CStr(bp.Value))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Every row of each string-typed column is rewritten in place; other columns are left
        ''' untouched.
        ''' </summary>
        Public Sub ReplaceAboPeriod(ByVal t As Table)
            For columnCounter = 0 To t.Columns.Count - 1
                If t.Columns.Column(columnCounter).DataType = BW2Global.DataTypeEnum.tString Then
                    For rowcounter = 0 To t.RowCount - 1
                        t.SetValue(rowcounter, columnCounter, ReplaceAboPeriodPlaceholders(CStr(t.GetValue(rowcounter, columnCounter))))
                    Next
                End If
            Next
        End Sub

    End Class
End Namespace
