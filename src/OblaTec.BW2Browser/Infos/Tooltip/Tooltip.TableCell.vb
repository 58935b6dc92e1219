Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools

Namespace Infos.Tooltip

    Partial Public Class Tooltip

        ''' <summary>
        ''' The table cell of property prop in row rowIdx: empty text for an empty value; a link
        ''' (text and the linked item ID) when the property is a link and the value an ID;
        ''' otherwise the value as text, formatted with prop.Format and the property's line and
        ''' character limits.
        ''' </summary>
        Private Function GetTableCell(t As Table, rowIdx As Integer, prop As [Property], boi As BusinessObjectInfo, rs As ResultSet) As TooltipComponent.Panels.Table.Cell
            Dim value As Object = GetPropertyValue(rs, t, rowIdx, prop.PropertyName, boi)
            If value Is Nothing OrElse IsDBNull(value) Then Return New TooltipComponent.Panels.Table.Cell("")
            Dim text As String = FormatString(value, prop, prop.Format)
            If prop.IsLink Then
                Dim linkName As String = If(String.IsNullOrEmpty(prop.LinkedPropertyName), prop.PropertyName, prop.LinkedPropertyName)
                Dim linkValue As Object = If(linkName = prop.PropertyName, value, GetPropertyValue(rs, t, rowIdx, linkName, boi))
                If linkValue IsNot Nothing AndAlso Not IsDBNull(linkValue) Then
                    Return New TooltipComponent.Panels.Table.Cell(text, Convert.ToString(linkValue, Globalization.CultureInfo.InvariantCulture))
                End If
            End If
            Return New TooltipComponent.Panels.Table.Cell(text)
        End Function

    End Class

End Namespace
