' Works out, for a mouse position over the grid's data area, which visible cell lies under the
' pointer, then picks the tooltip, whether a link or in-place edit is offered there, and the
' cursor. SetCursorAndTooltipForData drives the work: it finds the row and column headers,
' measures text, prefix icon and postfix widths, and asks IsHover whether the pointer is over a
' given part of the cell. CheckForLink uses IsHover to decide the link state. The remembered
' tooltip column, row and part let IsTooltipShown skip re-showing a tooltip while the pointer
' stays in one place. The cache helpers further down work out cached property names and their data
' types.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Globalization
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls.Grid
Imports OblaTec.BW2Browser.Documents
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global

Namespace Controls
Partial Public Class TreeGrid
  Inherits Forms.Control
  Implements IScrollable
  Implements IFilterable
  Implements IUpdatableGridInfo

#Region "Members"

  ' to calculate when you HoverClick...

#End Region

#Region "Sizing/Scrolling"

  ''' <summary>
  ''' Called with client coordinates. It sets m_EditEnabled, m_LinkEnabled, the tooltip fields and
  ''' Cursor, so it must run on every mouse move for those fields to match the pointer.
  ''' </summary>
  Private Sub SetCursorAndTooltipForData(ByVal X As Integer, ByVal Y As Integer)
    Dim ShowLink As Boolean
    Dim ShowEdit As Boolean
    Dim ShowColResize As Boolean
    Dim GotCell As Boolean

    ' Outside the data rectangle nothing is searched, so ShowEdit and ShowLink stay False and the
    ' cursor falls back to Default below.
    If Me.IsWithinDataRectangle(X, Y) Then

      ' We only need to go through visible columns and rows:
      For Row As Integer = 0 To m_VisibleRowsHeaders.Count - 1
        Dim VisibleRow As TGHeaders.TGHeader = m_VisibleRowsHeaders.Item(Row)
        ' Row found:
        If Y > VisibleRow.m_Rect.Top AndAlso Y < VisibleRow.m_Rect.Bottom Then
          For ColIndex As Integer = 0 To m_VisibleColumnsHeaders.Count - 1
            Dim VisibleColumn As TGHeaders.TGHeader = Me.m_VisibleColumnsHeaders.Item(ColIndex)
            ' To get the size:
            Dim ColSpan As Integer = Me.GetColumnWidth(VisibleColumn, VisibleRow)
            If X > VisibleColumn.m_Rect.Left AndAlso X < VisibleColumn.m_Rect.Left + ColSpan Then
              ' This is the case cell can be edited when clicked:
              Dim EditableCell As Boolean = (VisibleRow.m_Node.Key = "") OrElse (m_Style <> StyleTypes.Normal)
              If EditableCell = True Then
                ' Pass in this variables so IsHover can compute their values:
                Dim CellRect As New Rectangle(VisibleColumn.m_Rect.Left, VisibleRow.m_Rect.Top, VisibleColumn.m_Rect.Width, VisibleRow.m_Rect.Height)
                Dim RowIndention As Integer = 0
                ' Indentation applies only to hierarchical grids and only to columns flagged for
                ' indent, so IsHover shifts the cell's content right by the level's indent.
                If Me.m_Style = StyleTypes.Hierarchical Then
                  If VisibleColumn.m_Indent = True Then
                    RowIndention += Me.GetRowIndention(VisibleRow.m_Node.Level)
                  End If
                End If

                ' Plain text cells. Boolean and picture columns go to the branches further down.
                If VisibleColumn.m_PictureBehaviour = PictureBehaviour.none AndAlso VisibleColumn.m_DataType <> BW2Global.DataTypeEnum.tBoolean Then
                  ' To get information about links:
                  Dim Text As String = Me.GetText(VisibleColumn, VisibleRow, False, "", True)
                  Dim TextWidth As Integer = Me.GetTextWidth(VisibleColumn, VisibleRow, Text)
                  Dim PrefixIconWidth As Integer = 0

                  ' Add width of prefix column (clickedit and hoverclick?)
                  If VisibleColumn.PrefixIconColumn IsNot Nothing Then
                    ' The prefix icon counts as 16 pixels plus a 5 pixel gap. For example, 50
                    ' pixels of text become a TextWidth of 71, with the first 21 pixels belonging
                    ' to the icon.
                    PrefixIconWidth = 16 + 5
                    TextWidth += PrefixIconWidth
                  End If

                  ' A postfix column's text is appended after a space and its width is added. The
                  ' combined Text and TextWidth are then used for both the tooltip and the link
                  ' test.
                  If VisibleColumn.PostfixColumn IsNot Nothing Then
                    Dim PostfixText As String = Me.GetText(VisibleColumn.PostfixColumn, VisibleRow, False, "", True)
                    Dim PostfixTextWidth As Integer = Me.GetTextWidth(VisibleColumn.PostfixColumn, VisibleRow, PostfixText)
                    TextWidth += PostfixTextWidth
                    If Text = "" Then
                      Text = PostfixText
                    Else
                      Text &= " " & PostfixText
                    End If
                  End If

                  ' Reduce width if there's a gc
                  Dim HoleWidth As Integer = ColSpan
                  If Me.m_Style = StyleTypes.Hierarchical AndAlso VisibleColumn.m_Indent Then
                    HoleWidth -= Me.GetRowIndention(VisibleRow.m_Node.Level)
                  End If

                  ' The image is added to the tooltip, but links to business objects also need to be set if an icon is set.
                  If Me.IsHover(X, Y, TGHeaders.TGHeader.Part.Prefix, CellRect, RowIndention, VisibleColumn, VisibleRow, TextWidth, PrefixIconWidth, 0) Then
                    ' IsTooltipShown stops the same tooltip from being rebuilt on every mouse move
                    ' within the same column, row and part.
                    If Me.IsTooltipShown(VisibleColumn, VisibleRow, TGHeaders.TGHeader.Part.Prefix) = False Then
                      ShowPictureTooltip(VisibleColumn.PrefixIconColumn, VisibleRow)
                    End If
                    m_TooltipPart = TGHeaders.TGHeader.Part.Prefix
                  Else
                    If Me.IsTooltipShown(VisibleColumn, VisibleRow, TGHeaders.TGHeader.Part.Normal) = False Then
                      If VisibleColumn.m_PictureBehaviour = PictureBehaviour.none Then
                        ' Idlist?
                        If IsIDList(VisibleColumn.FieldName) AndAlso _
                          (String.Equals(VisibleColumn.m_TranslateFormat, "short", StringComparison.InvariantCultureIgnoreCase) OrElse _
                          String.Equals(VisibleColumn.m_TranslateFormat, "medium", StringComparison.InvariantCultureIgnoreCase)) Then
                          ' For an ID list in short or medium format, the tooltip has one line per
                          ' ID. Each line uses the table's resolved full translation when that has
                          ' the ID, and otherwise the long text from the portal's business item
                          ' text service.
                          Dim IDs() As Long = GetListIDs(VisibleColumn, VisibleRow)
                          Dim Tooltip As String = ""
                          For i As Integer = 0 To IDs.GetUpperBound(0)
                            If Tooltip <> "" Then Tooltip &= vbNewLine
                            m_Table.DoFullTranslation()
                            If m_Table.m_fulltranslateResolved IsNot Nothing AndAlso m_Table.m_fulltranslateResolved.ContainsKey(IDs(i)) Then
                              Tooltip &= CStr(m_Table.m_fulltranslateResolved(IDs(i)))
                            Else
                              Tooltip &= m_Portal.BusinessItemTextService.GetText(IDs(i), "long")
                            End If
                          Next
                          ' An empty list gives no tooltip, and the earlier tooltip is left as it
                          ' was.
                          If Tooltip <> "" Then
                            ShowInfoTooltip(Tooltip, VisibleColumn, VisibleRow)
                          End If
                        ElseIf String.Equals(VisibleColumn.m_TranslateFormat, "short", StringComparison.InvariantCultureIgnoreCase) Then
                          Dim ID As Long = Me.GetInfoTooltipID(VisibleColumn, VisibleRow)

                          ' The Long is converted to Boolean here, so any nonzero ID counts as
                          ' True. Cached items show their long text; otherwise the plain text
                          ' tooltip is used.
                          If ID Then
                            If m_Portal.Cache.IsCached(ID) Then
                              ShowInfoTooltip(m_Portal.Cache.GetItemTextLong(ID), VisibleColumn, VisibleRow)
                            Else
                              ShowTooltip(Text, TextWidth, HoleWidth, VisibleColumn, VisibleRow, True, False)
                            End If
                          Else
                            ShowTooltip(Text, TextWidth, HoleWidth, VisibleColumn, VisibleRow, True, False)
                          End If
                        Else
                          ' Dates shown in short date format get a separate date tooltip instead
                          ' of the text.
                          If VisibleColumn.m_DataType = BW2Global.DataTypeEnum.tDate AndAlso String.Equals(VisibleColumn.ValueFormat(False), "short date", StringComparison.InvariantCultureIgnoreCase) Then
                            ShowDateTooltip(VisibleColumn, VisibleRow)
                          Else
                            'Show link if is in other column
                            Dim BOID As Long = 0
                            ' IDs are only looked up for columns that are not marked as related in
                            ' the table, so related columns keep BOID at 0 and get the plain text
                            ' tooltip.
                            If m_Table.Columns.Column(VisibleColumn.m_FieldIndex).IsRelated = False Then BOID = Me.GetID(VisibleColumn, VisibleRow, -1)

                            ' When a nonzero ID is found in a column other than the ID column, the
                            ' link form of ShowTooltip is used, with the ID in place of the
                            ' widths.
                            If BOID <> 0 AndAlso VisibleColumn.FieldName <> Me.IDColumn Then
                              ShowTooltip(Text, BOID, 0, 0, VisibleColumn, VisibleRow, True, True)
                            Else
                              ShowTooltip(Text, TextWidth, HoleWidth, VisibleColumn, VisibleRow, True, False)
                            End If
                          End If
                        End If
                      Else
                        Container.ToolTipTextDeActivate()
                      End If
                    End If
                    m_TooltipPart = TGHeaders.TGHeader.Part.Normal
                  End If

                  ' Remembering the cell here is what IsTooltipShown compares against on the next
                  ' move.
                  m_TooltipColumn = VisibleColumn
                  m_TooltipRow = VisibleRow

                  ' The link test runs on the main column first. If that gives no link, the
                  ' postfix column's link setting gets a chance, with the same combined text and
                  ' widths.
                  ShowLink = Me.CheckForLink(VisibleColumn, VisibleRow, Text, TextWidth, PrefixIconWidth, RowIndention, X, Y, CellRect)
                  If ShowLink = False AndAlso VisibleColumn.PostfixColumn IsNot Nothing Then
                    ShowLink = Me.CheckForLink(VisibleColumn.PostfixColumn, VisibleRow, Text, TextWidth, PrefixIconWidth, RowIndention, X, Y, CellRect)
                  End If
                ElseIf (VisibleColumn.m_PictureBehaviour = PictureBehaviour.TrueFalse OrElse VisibleColumn.m_DataType = BW2Global.DataTypeEnum.tBoolean) Then

                  ' For boolean or TrueFalse columns, hovering the drawn picture sets
                  ' ShowColResize. Further down that keeps the Default cursor instead of IBeam
                  ' even when editing is allowed.
                  Dim Picture As Bitmap = Me.GetPicture(VisibleColumn, VisibleRow)
                  If Picture IsNot Nothing Then
                    If Me.IsHover(X, Y, TGHeaders.TGHeader.Part.Normal, CellRect, RowIndention, VisibleColumn, VisibleRow, Picture.Width, 0, 0, CellRect.Height, False) = True Then
                      ShowColResize = True
                    End If
                  End If

                  ' Tooltip shown? 
                  If Me.IsTooltipShown(VisibleColumn, VisibleRow, TGHeaders.TGHeader.Part.Normal) = False Then
                    ' An empty text with widths of 1 is passed, so this call never gets real text
                    ' to show for a checkbox cell.
                    ShowTooltip("", 1, 1, VisibleColumn, VisibleRow, False, False)
                  End If
                ElseIf VisibleColumn.m_PictureBehaviour = PictureBehaviour.Translate Then
                  ' Pass in this variables so IsHover can compute their values:
                  Dim Picture As Bitmap = Me.GetPicture(VisibleColumn, VisibleRow)
                  If Picture IsNot Nothing Then
                    If Me.IsHover(X, Y, TGHeaders.TGHeader.Part.Normal, CellRect, RowIndention, VisibleColumn, VisibleRow, Picture.Width, 0, 0, CellRect.Height, False) = True Then
                      ShowColResize = True
                    End If
                  End If

                  ' Tooltip shown? 
                  If Me.IsTooltipShown(VisibleColumn, VisibleRow, TGHeaders.TGHeader.Part.Normal) = False Then
                    ' Translated picture columns get a picture tooltip. The cell is remembered
                    ' here because this branch skips the assignments made in the text branch.
                    ShowPictureTooltip(VisibleColumn, VisibleRow)
                    m_TooltipColumn = VisibleColumn
                    m_TooltipRow = VisibleRow
                  End If
                End If

                ' There's no edit cell if the for is dirty
                If EditableCell AndAlso ShowLink = False AndAlso VisibleColumn.ReadOnly = False AndAlso Me.m_EditStyle = EditStyleTypes.ClickEdit AndAlso InStr(VisibleColumn.Translation, "\") <= 0 AndAlso Me.EditEnabled = True Then
                  ShowEdit = True
                End If
              End If

              ' The cell counts as found even when it is not editable. Leaving both loops stops
              ' later columns or rows from overwriting the result.
              GotCell = True
              Exit For
            End If
          Next
        End If
        If GotCell Then Exit For
      Next

      ' else if its not a hyper auslow we have to do some stuff in order to obtain the tooltiptext-box to disappear:
      If GotCell = False Then
        ' Time to close the tooltip
        Container.ToolTipTextDeActivate()
        m_TooltipColumn = Nothing
        m_TooltipRow = Nothing
      End If

      ' In Normal style, a row with a node key gets a row-wide tooltip of its sort key, sized to
      ' the data width minus indent and the vertical scrollbar. The row header lookup uses Level -
      ' 1, so level 1 maps to index 0.
      If m_Style = StyleTypes.Normal Then
        ' For list grid we show the indenteded full text
        For Row As Integer = 0 To m_VisibleRowsHeaders.Count - 1
          Dim VisibleRow As TGHeaders.TGHeader = m_VisibleRowsHeaders.Item(Row)
          If Y > VisibleRow.m_Rect.Top AndAlso Y < VisibleRow.m_Rect.Bottom AndAlso VisibleRow.m_Node.Key <> "" Then
            Dim RowGC As TGHeaders.TGHeader = m_RowGCHeaders.Item(VisibleRow.m_Node.Level - 1S)
            Dim Width As Integer = m_DataRect.Width
            If m_RowGCHeaders.Count > 0 Then Width -= Me.GetRowIndention(VisibleRow.m_Node.Level)
            ' Reduce image if vscrollbar is visible
            If m_ScrollV.Visible Then Width -= m_ScrollV.Rect.Width
            ' The tooltip is only replaced when the pointer moves to a different row, because
            ' m_TooltipRow is updated right after.
            If m_TooltipRow IsNot VisibleRow Then
              If VisibleRow.m_PictureBehaviour = PictureBehaviour.none Then
                ShowTooltip(RowGC, VisibleRow, VisibleRow.m_Node.SortKey, Width, True, True)
              Else
                Container.ToolTipTextDeActivate()
              End If
            End If
            m_TooltipRow = VisibleRow
          End If
        Next
      End If
    End If

    m_EditEnabled = ShowEdit

    m_LinkEnabled = ShowLink

    ' A link wins over editing, and editing wins over the default cursor. Editing shows IBeam
    ' unless the pointer is over a boolean or translated picture.
    If ShowLink Then
      Cursor = Cursors.Hand
    ElseIf ShowEdit Then
      If ShowColResize Then
        Cursor = Cursors.Default
      Else
        Cursor = Cursors.IBeam
      End If
    Else
      Cursor = Cursors.Default
    End If

    ' While m_SizeEnabled is set, this call clears it and forces the Default cursor, which
    ' overrides the choice just made.
    If m_SizeEnabled Then
      m_SizeEnabled = False
      Cursor = Cursors.Default
    End If

  End Sub

  ''' <summary>
  ''' Returns whether the pointer is over a usable link in the column. As a side effect it sets
  ''' m_LinkValue even when the result is False, so that field always holds the last column checked.
  ''' </summary>
  Private Function CheckForLink(ByVal VisibleColumn As TGHeaders.TGHeader, ByVal VisibleRow As TGHeaders.TGHeader, ByVal Text As String, ByVal TextWidth As Integer, ByVal PrefixIconWidth As Integer, ByVal RowIndention As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal CellRect As Rectangle) As Boolean
    Dim ShowLink As Boolean

    If VisibleColumn.m_Link Then
      Dim LinkValue As String = Me.GetText(VisibleColumn, VisibleRow, True, "", True)
      m_LinkValue = LinkValue
      ' No Value no link
      If m_LinkValue = "" Then
        ShowLink = False
      ElseIf VisibleColumn.m_PictureBehaviour = PictureBehaviour.none Then
        ' Idlist?
        Dim PrefixIconXPos As Integer = 0
        ' For text, only the text area counts as the link, not the prefix icon. PrefixIconXPos is
        ' passed ByRef and gets back the left edge IsHover worked out.
        ShowLink = Me.IsHover(X, Y, TGHeaders.TGHeader.Part.Normal, CellRect, RowIndention, VisibleColumn, VisibleRow, TextWidth, PrefixIconWidth, 0, -1, True, PrefixIconXPos)
        If ShowLink = True AndAlso Me.IsIDList(VisibleColumn.FieldName) = True Then
          ' Get ID if there's an ID pointed
          Dim ID As Long = Me.GetListIDAt(X, VisibleColumn, VisibleRow, Text, PrefixIconXPos, TextWidth)
          If ID = 0 Then
            m_LinkValue = ""
          Else
            m_LinkValue = CStr(ID)
          End If
          ' No ID in list -> no link
          ShowLink = (m_LinkValue <> "")
        End If
      Else
        ' Picture columns link anywhere in the cell, with no hover test.
        ShowLink = True
      End If
    End If
    Return ShowLink
  End Function

  ' Used to evaluate True/False values
  Friend Function IsValueTrue(ByVal DataType As BW2Global.DataTypeEnum, ByVal Value As Object) As Boolean
    ' Every data type up to tDouble in the enum's order is treated as numeric, and any nonzero
    ' value is True. CDbl throws if the value cannot be converted.
    Select Case DataType
      Case Is <= BW2Global.DataTypeEnum.tDouble
        If CDbl(Value) = 0 Then
          Return False
        Else
          Return True
        End If
      Case Else

        Dim Val As String = CStr(Value)
        If Val Is Nothing Then Val = ""
        ' Other types are compared as trimmed, lower-cased text. For example, " FALSE " and "0"
        ' give False, while "no" and "1" give True.
        Val = Val.ToLower(CultureInfo.InvariantCulture).Trim

        If Val = "" OrElse Val = "false" OrElse Val = "0" Then
          Return False
        Else
          Return True
        End If
    End Select
  End Function

  ' If the X/Y is hovering over the column part (The pictures)
  Private Function IsHover(ByVal X As Integer, ByVal Y As Integer, ByVal ColumnPart As TGHeaders.TGHeader.Part, ByVal CellRect As Rectangle, ByVal RowIndention As Integer, ByVal VisibleColumn As TGHeaders.TGHeader, ByVal VisibleRow As TGHeaders.TGHeader, ByVal HoleWidth As Integer, ByVal PrefixIconWidth As Integer, ByVal PostfixWidth As Integer, Optional ByVal Height As Integer = -1, Optional IsText As Boolean = True, Optional ByRef XPos As Integer = -1) As Boolean
    Dim YPos As Integer
    Dim Width As Integer

    ' No icon no hover..
    Select Case ColumnPart
      Case TGHeaders.TGHeader.Part.Prefix
        ' Asking for a prefix or postfix part of a column that has no such column is always a
        ' miss.
        If VisibleColumn.PrefixIconColumn Is Nothing Then Return False
      Case TGHeaders.TGHeader.Part.Postfix
        If VisibleColumn.PostfixColumn Is Nothing Then Return False
    End Select

    ' XPos starts at the cell's left edge plus indent, then moves by alignment. Its final value
    ' goes back to ByRef callers such as CheckForLink.
    XPos = CellRect.Left
    YPos = CellRect.Top

    Width = 0
    ' Add indention
    XPos += RowIndention

    If ColumnPart = TGHeaders.TGHeader.Part.Postfix Then
      Width = PostfixWidth

      ' Alignment
      Select Case VisibleColumn.m_Alignment
        Case TextAlignment.Center
          ' With CellRect.Width 100, HoleWidth 60 and a postfix 20 wide, centred content starts at
          ' 20 and the postfix at 20 + 40 = 60 from the cell's left.
          XPos += CInt(CellRect.Width / 2 - HoleWidth / 2) + (HoleWidth - Width)
        Case TextAlignment.Right
          ' Right-aligned postfix sits flush at the cell's right edge. For text it is pulled in by
          ' the text offset.
          XPos += CellRect.Width - Width
          If IsText Then XPos -= m_TextOffset.X
        Case Else
          ' Add all holewidth
          XPos += HoleWidth - Width
          If IsText Then XPos += m_TextOffset.X
      End Select
    Else
      Select Case VisibleColumn.m_Alignment
        Case TextAlignment.Center
          XPos += CInt(CellRect.Width / 2 - HoleWidth / 2)
        Case TextAlignment.Right
          ' Right-aligned content starts HoleWidth before the cell's right edge, so HoleWidth must
          ' include any prefix icon width for the icon to line up.
          XPos += CellRect.Width - HoleWidth
          If IsText Then XPos -= m_TextOffset.X
        Case Else
          If IsText Then XPos += m_TextOffset.X
      End Select

      ' The prefix part covers the first PrefixIconWidth pixels. The normal part starts after the
      ' icon and covers the rest of HoleWidth.
      If ColumnPart = TGHeaders.TGHeader.Part.Prefix Then
        Width = PrefixIconWidth
      Else
        XPos += PrefixIconWidth
        Width = HoleWidth - PrefixIconWidth
      End If
    End If

    ' See if coordinates are hovering data picture
    If X > XPos AndAlso X < XPos + Width AndAlso (Height = -1 OrElse (Y > YPos AndAlso Y < YPos + Height)) Then
      Return True
    End If
  End Function

  ''' <summary>
  ''' Works out the data type of a translate format. Anything unknown, or any error, gives tString.
  ''' </summary>
  Private Function GetCachePropertyDatatype(ByVal TranslateFormat As String) As BW2Global.DataTypeEnum
    Try
      If TranslateFormat = "" Then
        Return BW2Global.DataTypeEnum.tString
      Else
        Select Case TranslateFormat.ToLower(CultureInfo.InvariantCulture)
          ' The named text formats always give string data.
          Case "short", "medium", "long", "dropdown", "picturename"
            Return BW2Global.DataTypeEnum.tString
          Case Else
            ' A bracketed property reference such as "[{Name}]" is reduced to "Name". It is only
            ' resolved when that name is one of the cached properties.
            TranslateFormat = Replace(TranslateFormat, "[{", "")
            TranslateFormat = Replace(TranslateFormat, "}]", "")
            If m_CachedProperties IsNot Nothing AndAlso m_CachedProperties.ContainsKey(TranslateFormat) Then
              ' The default business object info is used first. Otherwise the info is taken from
              ' the current row's ID, and failures there are swallowed so BOInfo just stays
              ' Nothing.
              Dim BOInfo As Infos.IBrowseable = DefaultBusinessObjectInfo
              If BOInfo Is Nothing Then
                Try
                  BOInfo = Me.GetBOInfoFromBOID(m_Table.CurrentRowIndex, m_BOIDColumn)
                Catch
                End Try
              End If
              If BOInfo IsNot Nothing Then
                Try
                  If TypeOf (BOInfo) Is BusinessObjectInfo Then
                    Dim BusinessObjectInfo As BusinessObjectInfo = CType(BOInfo, BusinessObjectInfo)
                    ' Regular properties are checked before stream properties. A name found in
                    ' neither falls through to tString.
                    If BusinessObjectInfo.PropertyInfos.KeyExists(TranslateFormat) Then
                      Return BusinessItem.DatatypeFromPropertyType(BusinessObjectInfo.PropertyInfos.Item(TranslateFormat).DataType)
                    ElseIf BusinessObjectInfo.StreamPropertyInfos.KeyExists(TranslateFormat) Then
                      Return BusinessItem.DatatypeFromPropertyType(BusinessObjectInfo.StreamPropertyInfos.Item(TranslateFormat).DataType)
                    End If
                  ElseIf TypeOf (BOInfo) Is BusinessObjectGroupInfo Then
                    ' For a group, the first member ID in the comma-separated list decides the
                    ' type, so all members are taken to share that property's type.
                    Dim Members() As String = Split(CType(BOInfo, BusinessObjectGroupInfo).MembersID, ",")
                    If Members.GetUpperBound(0) >= 0 Then
                      Dim BusinessObjectInfo As BusinessObjectInfo = m_Portal.ConfigurationInfo.BusinessObjectInfos(CLng(Members(0)))
                      If BusinessObjectInfo.PropertyInfos.KeyExists(TranslateFormat) Then
                        Return BusinessItem.DatatypeFromPropertyType(BusinessObjectInfo.PropertyInfos.Item(TranslateFormat).DataType)
                      ElseIf BusinessObjectInfo.StreamPropertyInfos.KeyExists(TranslateFormat) Then
                        Return BusinessItem.DatatypeFromPropertyType(BusinessObjectInfo.StreamPropertyInfos.Item(TranslateFormat).DataType)
                      End If
                    End If
                  End If
                Catch ex As System.Exception
                  Me.TraceError(ex)
                End Try
              End If
            End If
            Return BW2Global.DataTypeEnum.tString
        End Select
      End If
    Catch ex As System.Exception
      Me.TraceError(ex)
      Return BW2Global.DataTypeEnum.tString
    End Try
  End Function

  ''' <summary>
  ''' An empty or missing name, or no cache list, returns Nothing, which becomes False for a
  ''' Boolean.
  ''' </summary>
  Private Function CacheExists(ByVal ColumnName As String) As Boolean
    If m_CachedProperties IsNot Nothing AndAlso ColumnName IsNot Nothing AndAlso ColumnName <> "" Then
      Dim Result As Boolean = m_CachedProperties.ContainsKey(ColumnName)
      ' For group infos, being in the cached list is not enough: the group must also report the
      ' field as cached.
      If Result AndAlso DefaultBusinessObjectInfo IsNot Nothing AndAlso TypeOf (Me.DefaultBusinessObjectInfo) Is BusinessObjectGroupInfo Then
        Result = CType(DefaultBusinessObjectInfo, BusinessObjectGroupInfo).IsFieldCached(ColumnName)
      End If
      Return Result
    End If

    Return Nothing
  End Function

  Private Function IsSpecialCacheColumn(ByVal ColumnName As String) As Boolean
    ' The suffix check ignores case and surrounding spaces. A null or empty name falls through to
    ' the default False.
    If ColumnName IsNot Nothing AndAlso ColumnName <> "" Then
      Dim PropName As String = ColumnName.ToLower(CultureInfo.InvariantCulture).Trim
      Return (PropName.EndsWith("_id") OrElse PropName.EndsWith("_boid") OrElse PropName.EndsWith("_guid") OrElse PropName.EndsWith("_picturename"))
    End If
  End Function

  ''' <summary>
  ''' Adds the object's cached property names, separated by semicolons, to Properties, using each
  ''' name as both key and value. Nothing is added when the object has a cache filter.
  ''' </summary>
  Private Sub AddCachedFields(ByVal BOInfo As BusinessObjectInfo, ByVal Properties As SortedList, ByVal WithSpecialColumns As Boolean)
    Dim CachedProperties() As String
    If BOInfo.CacheFilter = "" Then
      CachedProperties = Split(BOInfo.CachedProperties, ";")
      For Each Val As String In CachedProperties
        ' Empty entries and names already present are skipped, which keeps SortedList.Add from
        ' throwing on duplicate keys.
        If Val <> "" AndAlso Not Properties.ContainsKey(Val) Then
          ' With special columns on, only names ending in "_id" are excluded, so "_boid", "_guid"
          ' and "_picturename" names get in. With it off, all four suffixes are excluded.
          If WithSpecialColumns AndAlso Not Val.ToLower(CultureInfo.InvariantCulture).Trim.EndsWith("_id") Then
            Properties.Add(Val, Val)
          ElseIf Not IsSpecialCacheColumn(Val) Then
            Properties.Add(Val, Val)
          End If
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' Parameterless overload that forwards an empty string to the one-argument GetCachedProperties.
  ''' </summary>
  Private Function GetCachedProperties() As SortedList
    Return Me.GetCachedProperties("")
  End Function

#End Region

End Class
End Namespace
