Imports System.Drawing
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Controls.Grid.Formatting
Imports OblaTec.BW2Browser.Controls.Grid.TGHeaders

Namespace Controls

    ' Column headers: the column panel of the grid editor, scrolling a column into view, drawing a
    ' normal header, and writing the headers to an export or a saved view.
    Partial Public Class TreeGrid

        ''' <summary>
        ''' Shows Header in the column panel of the grid editor (Nothing empties and disables the
        ''' panel). m_FillFormatHeader is set while the fields are written, so
        ''' OnEditPropertyChanged ignores these writes.
        ''' </summary>
        Private Sub SetFormatHeader(ByVal Header As TGHeader, ByVal EditItem As BusinessItem)
            m_FormatHeader = Header
            If EditItem Is Nothing Then Return
            m_FillFormatHeader = True
            Try
                With EditItem.Properties
                    SetEditValue(EditItem, "ColumnCaptionKey", If(Header Is Nothing, Nothing, CObj(Header.CaptionKey)))
                    SetEditValue(EditItem, "ColumnVisible", If(Header Is Nothing, Nothing, CObj(Header.m_Headers Is m_ColumnHeaders)))
                    SetEditValue(EditItem, "ColumnHidden", If(Header Is Nothing, Nothing, CObj(Header.m_Headers Is m_HiddenHeaders)))
                    SetEditValue(EditItem, "ColumnGetData", If(Header Is Nothing, Nothing, CObj(Header.IsGetData)))
                    SetEditValue(EditItem, "ColumnReadOnly", If(Header Is Nothing, Nothing, CObj(Header.ReadOnly)))
                    SetEditValue(EditItem, "ColumnIndent", If(Header Is Nothing, Nothing, CObj(If(Header.m_Indent, 1L, 0L))))
                    SetEditValue(EditItem, "Alignment", If(Header Is Nothing, Nothing, CObj(CLng(Header.m_Alignment))))
                    SetEditValue(EditItem, "PictureBehaviour", If(Header Is Nothing, Nothing, CObj(CLng(Header.m_PictureBehaviour))))
                    SetEditValue(EditItem, "PictureKey", If(Header Is Nothing, Nothing, CObj(Header.m_PictureKey)))
                    SetEditValue(EditItem, "TranslationPrefix", If(Header Is Nothing, Nothing, CObj(Header.m_TranslationPrefix)))
                    SetEditValue(EditItem, "Format", If(Header Is Nothing, Nothing, CObj(Header.ValueFormat(True))))
                    SetEditValue(EditItem, "TranslateFormat", If(Header Is Nothing, Nothing, CObj(Header.m_TranslateFormat)))
                    SetEditValue(EditItem, "Translation", If(Header Is Nothing, Nothing, CObj(Header.Translation)))
                    SetEditValue(EditItem, "FullTranslateStatement", If(Header Is Nothing, Nothing, CObj(Header.m_FullTranslateStatement)))
                    SetEditValue(EditItem, "SortAsDatatype", If(Header Is Nothing, Nothing, CObj(CLng(Header.m_SortAsDatatype))))
                    SetEditValue(EditItem, "ConvertRTF", If(Header Is Nothing, Nothing, CObj(Header.m_ConvertRTF)))
                    SetEditValue(EditItem, "Link", If(Header Is Nothing, Nothing, CObj(Header.m_Link)))
                    SetEditValue(EditItem, "GroupCalculateSum", If(Header Is Nothing, Nothing, CObj(Header.m_CalculateSum)))
                    SetEditValue(EditItem, "GroupCalculateCount", If(Header Is Nothing, Nothing, CObj(Header.m_CalculateCount)))
                    SetEditValue(EditItem, "GroupCalculateAverage", If(Header Is Nothing, Nothing, CObj(Header.m_CalculateAverage)))
                    SetEditValue(EditItem, "GroupCalculateMax", If(Header Is Nothing, Nothing, CObj(Header.m_CalculateMax)))
                    SetEditValue(EditItem, "GroupCalculateMin", If(Header Is Nothing, Nothing, CObj(Header.m_CalculateMin)))
                    SetEditValue(EditItem, "GroupCalculateEmpty", If(Header Is Nothing, Nothing, CObj(Header.m_CalculateEmpty)))
                End With
            Finally
                m_FillFormatHeader = False
            End Try
        End Sub

        ''' <summary>
        ''' Writes an editor property when the editor has it; the input control named "Input" +
        ''' name (if any) is enabled only while a value is shown.
        ''' </summary>
        Private Shared Sub SetEditValue(ByVal EditItem As BusinessItem, ByVal Name As String, ByVal Value As Object)
            If Not EditItem.Properties.Exists(Name) Then Return
            EditItem.Properties(Name).Value = Value
            If EditItem.Host IsNot Nothing AndAlso EditItem.Host.ControlNames.ContainsKey("Input" & Name) Then
                EditItem.Host("Input" & Name).Enabled = Value IsNot Nothing
            End If
        End Sub

        ''' <summary>
        ''' Scrolls horizontally so the column of Header is inside the data area. Headers that are
        ''' not visible columns are left alone.
        ''' </summary>
        Friend Sub MakeColumnVisible(ByVal Header As TGHeader)
            If Header Is Nothing OrElse Header.m_Headers IsNot m_ColumnHeaders Then Return
            If m_ScrollH Is Nothing OrElse Not m_ScrollH.Visible Then Return
            Dim rect As Rectangle = Header.m_Rect
            Dim delta As Integer = 0
            If rect.Right > m_DataRect.Right Then delta = rect.Right - m_DataRect.Right
            If rect.Left - delta < m_DataRect.Left Then delta = rect.Left - m_DataRect.Left
            If delta = 0 Then Return
            m_ScrollH.Value = Math.Max(m_ScrollH.Min, Math.Min(m_ScrollH.Max, m_ScrollH.Value + delta))
            InvalidateDisplay()
        End Sub

        ''' <summary>
        ''' Draws one normal header in its rectangle with the header format FormatKey. The sort
        ''' direction is shown as a small triangle at the right, an active column filter as a
        ''' funnel mark, and Aggregation (e.g. "Sum") is appended to the caption.
        ''' </summary>
        Private Sub DrawHeader(ByVal h As TGHeader, ByVal Draw As Forms.Drawing, ByVal PosHori As BorderFormat.BorderDrawPos,
                               ByVal DrawSort As Boolean, ByVal IsColumn As Boolean, ByVal FormatKey As String,
                               Optional ByVal Aggregation As String = "", Optional ByVal DrawFilter As Boolean = False)
            If h Is Nothing Then Return
            Dim format As FormatRenderer = m_Formatting.GetHeaderRenderer(FormatKey, h.m_Node, Nothing)
            Try
                Dim caption As String = h.Caption
                If Aggregation <> "" Then caption &= " (" & Aggregation & ")"
                Dim marginRight As Integer = If(DrawSort OrElse DrawFilter, 12, -1)
                format.Draw(Draw, h.m_Rect, caption, h.m_Alignment, 0, 0, Nothing, Nothing, PosHori, BorderFormat.BorderDrawPos.Middle, Nothing, marginRight)

                Dim cx As Integer = h.m_Rect.Right - 8
                Dim cy As Integer = h.m_Rect.Top + h.m_Rect.Height \ 2
                If DrawSort Then
                    Dim pts As Point()
                    If h.m_SortDesc Then
                        pts = {New Point(cx - 3, cy - 2), New Point(cx + 3, cy - 2), New Point(cx, cy + 2)}
                    Else
                        pts = {New Point(cx - 3, cy + 2), New Point(cx + 3, cy + 2), New Point(cx, cy - 2)}
                    End If
                    Using path As New Drawing2D.GraphicsPath()
                        path.AddPolygon(pts)
                        Draw.FillPath(path)
                    End Using
                End If
                If DrawFilter AndAlso h.m_ColumnsFilter IsNot Nothing AndAlso h.m_ColumnsFilter.GetValues(False).Length > 0 Then
                    Dim fx As Integer = If(DrawSort, cx - 9, cx)
                    Dim funnel As Point() = {New Point(fx - 3, cy - 3), New Point(fx + 3, cy - 3), New Point(fx + 1, cy), New Point(fx + 1, cy + 3), New Point(fx - 1, cy + 3), New Point(fx - 1, cy)}
                    Using path As New Drawing2D.GraphicsPath()
                        path.AddPolygon(funnel)
                        Draw.FillPath(path)
                    End Using
                End If
            Finally
                format.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Writes one "Column" element per header of Headers into the export, with the area it
        ''' is in (Source) and its layout settings.
        ''' </summary>
        Private Sub ExportColumn(ByVal tw As Xml.XmlTextWriter, ByVal Context As ExportContext, ByVal Headers As TGHeaders, ByVal Source As HeaderSources)
            If Context Is Nothing OrElse Headers Is Nothing Then Return
            For i As Integer = 0 To Headers.Count - 1
                Dim h As TGHeader = Headers(i)
                tw.WriteStartElement("Column")
                tw.WriteAttributeString("Source", Source.ToString())
                tw.WriteAttributeString("GUID", CType(h, IInternalUpdatableGridColumnInfo).Guid)
                tw.WriteAttributeString("FieldName", h.FieldName)
                tw.WriteAttributeString("CaptionKey", h.CaptionKey)
                tw.WriteAttributeString("Width", h.GetWidth().ToString(Globalization.CultureInfo.InvariantCulture))
                tw.WriteAttributeString("Alignment", CInt(h.m_Alignment).ToString(Globalization.CultureInfo.InvariantCulture))
                tw.WriteAttributeString("SortIndex", h.m_SortIndex.ToString(Globalization.CultureInfo.InvariantCulture))
                tw.WriteAttributeString("SortDesc", If(h.m_SortDesc, "1", "0"))
                tw.WriteAttributeString("Format", h.ValueFormat(True))
                tw.WriteAttributeString("TranslateFormat", h.m_TranslateFormat)
                tw.WriteEndElement()
            Next
        End Sub

        ''' <summary>
        ''' Saves the headers of an OLAP area into the view, in the form ViewLoadColumns reads: one
        ''' element per header with the attributes Key and GUID, a ShowEmptyValues child and a
        ''' ColumnData child. ColumnData has the attribute ShowAll "1" and one element per
        ''' deselected value (attribute ID, child IsSet 0), or ShowAll "0" when no value is
        ''' deselected.
        ''' </summary>
        Private Sub ViewSaveColumns(ByVal XMLDOM As Tools.XMLFile, ByVal Name As String, ByVal Parent As String, ByVal Headers As TGHeaders)
            Dim area As Xml.XmlElement = CType(XMLDOM(Name, Parent), Xml.XmlElement)
            If area Is Nothing Then Return
            area.RemoveAll()
            Dim doc As Xml.XmlDocument = area.OwnerDocument
            For i As Integer = 0 To Headers.Count - 1
                Dim h As TGHeader = Headers(i)
                Dim e As Xml.XmlElement = doc.CreateElement("Column")
                e.SetAttribute("Key", h.FieldName)
                e.SetAttribute("GUID", CType(h, IInternalUpdatableGridColumnInfo).Guid)
                If h.m_ColumnsFilter IsNot Nothing Then
                    Dim showEmpty As Xml.XmlElement = doc.CreateElement("ShowEmptyValues")
                    showEmpty.InnerText = If(h.m_ColumnsFilter.ShowEmptyValues, "1", "0")
                    e.AppendChild(showEmpty)
                    Dim data As Xml.XmlElement = doc.CreateElement("ColumnData")
                    Dim deselected As Filters.ColumnFilter.ColumnValue() = h.m_ColumnsFilter.GetValues(False)
                    data.SetAttribute("ShowAll", If(deselected.Length > 0, "1", "0"))
                    If deselected.Length > 0 Then
                        For Each v As Filters.ColumnFilter.ColumnValue In h.m_ColumnsFilter.GetValues()
                            Dim ve As Xml.XmlElement = doc.CreateElement("Value")
                            ve.SetAttribute("ID", v.ID.ToString(Globalization.CultureInfo.InvariantCulture))
                            Dim isSet As Xml.XmlElement = doc.CreateElement("IsSet")
                            isSet.InnerText = If(v.IsSelected, "1", "0")
                            ve.AppendChild(isSet)
                            data.AppendChild(ve)
                        Next
                    End If
                    e.AppendChild(data)
                End If
                area.AppendChild(e)
            Next
        End Sub

    End Class

End Namespace
