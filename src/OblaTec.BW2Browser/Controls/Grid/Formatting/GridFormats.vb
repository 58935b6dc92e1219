' Holds a TreeGrid's keyed row, column and header formats and builds FormatRenderer objects from
' them to measure heights and widths. Each DataRowFormat pairs a header and a cell ContentFormat.
' GridFormats stores the formats in an ArrayList, maps each key to its list index in a Hashtable,
' and writes that index back into the format, so a cached height can be found from a ContentFormat
' through its parent. The renderer builders stack any extra formats, then the formats found by
' key, then the default when nothing matched, and combine them.
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Controls.Grid.TGNodes
Imports OblaTec.BW2Browser.Controls.Grid.TGRules
Namespace Controls.Grid.Formatting


Friend Class GridFormats
  Implements IDisposable

  Friend m_TG As TreeGrid
  Private m_DefaultFormat As DataRowFormat
  Private m_Formats As New ArrayList
  Private m_Keys As New Hashtable
  ''' <summary>
  ''' Parallel to m_Formats and indexed by DataRowFormat.m_Index; -1 means not measured yet.
  ''' </summary>
  Private m_CellHeights() As Single
  Private m_HeaderHeights() As Single

  Public Sub New(TG As TreeGrid)
    m_TG = TG
    Clear()
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    DisposeFormats()
    m_TG = Nothing
    m_Formats = Nothing
    m_CellHeights = Nothing
    m_HeaderHeights = Nothing
    m_Keys = Nothing
    m_DefaultFormat = Nothing
  End Sub
  Private Sub DisposeFormats()
    For i As Integer = 0 To m_Formats.Count - 1
      CType(m_Formats(i), DataRowFormat).Dispose()
    Next
    m_Formats.Clear()
  End Sub

  ''' <summary>
  ''' A duplicate key throws before anything changes. The height arrays grow first, while
  ''' m_Formats.Count still equals the index the new format is about to get, so the slot and the
  ''' index line up.
  ''' </summary>
  Public Sub Add(DRF As DataRowFormat)
    If m_Keys.ContainsKey(DRF.Key) Then Throw New ArgumentException("key already exists")
    ReDim Preserve m_CellHeights(m_Formats.Count)
    ReDim Preserve m_HeaderHeights(m_Formats.Count)
    m_CellHeights(m_Formats.Count) = -1
    m_HeaderHeights(m_Formats.Count) = -1
    Dim ix As Integer = m_Formats.Add(DRF)
    DRF.m_Index = ix
    m_Keys.Add(DRF.Key, ix)
  End Sub
  ''' <summary>
  ''' Disposes every stored format, including the previous default, then registers a fresh one under
  ''' the key Default at index 0. m_TG must already be set because the new default reads its colors
  ''' from the grid's skin.
  ''' </summary>
  Public Sub Clear()
    DisposeFormats()
    m_Formats.Clear()
    m_Keys = New Hashtable

    m_DefaultFormat = New DataRowFormat(m_TG, "Default")
    m_DefaultFormat.Header.BackgroundFill.Color1 = m_TG.Skin.FormSkin.BaseColor
    m_DefaultFormat.Header.Font.Fill.Color1 = m_TG.Skin.ControlSkin.GridHeaderFontFillColor
    m_DefaultFormat.Header.Border.Draw3D = True
    m_DefaultFormat.Cell.Font.Fill.Color1 = Color.Black
    m_DefaultFormat.Cell.Border.Fill.Color1 = m_TG.m_LineColor
    m_DefaultFormat.Cell.Border.MiddleHorizontalBorderSize = 1
    m_DefaultFormat.Cell.Border.MiddleVerticalBorderSize = 1
    m_DefaultFormat.Cell.Border.RightBorderSize = 1
    m_DefaultFormat.Cell.Border.LowerBorderSize = 1
    m_DefaultFormat.Cell.Border.LeftBorderSize = 1
    Add(m_DefaultFormat)
    ClearHeights()
  End Sub
  ''' <summary>
  ''' Reapplies only the skin-dependent colors of the default format; border sizes, formats added by
  ''' key and the height cache stay as they are.
  ''' </summary>
  Public Sub OnDesignStyleChanged()
    m_DefaultFormat.Header.BackgroundFill.Color1 = m_TG.Skin.FormSkin.BaseColor
    m_DefaultFormat.Header.Font.Fill.Color1 = m_TG.Skin.ControlSkin.GridHeaderFontFillColor
    m_DefaultFormat.Cell.Font.Fill.Color1 = Color.Black
    m_DefaultFormat.Cell.Border.Fill.Color1 = m_TG.m_LineColor
  End Sub
  ''' <summary>
  ''' Resizes both arrays to the current format count and marks every slot -1, so the next GetHeight
  ''' call for each format measures again.
  ''' </summary>
  Public Sub ClearHeights()
    ReDim m_CellHeights(m_Formats.Count - 1)
    ReDim m_HeaderHeights(m_Formats.Count - 1)
    For i As Integer = 0 To m_CellHeights.GetUpperBound(0)
      m_CellHeights(i) = -1
      m_HeaderHeights(i) = -1
    Next
  End Sub
  Public ReadOnly Property Count As Integer
    Get
      Return m_Formats.Count
    End Get
  End Property

  Public ReadOnly Property DefaultFormat As DataRowFormat
    Get
      Return m_DefaultFormat
    End Get
  End Property

  ''' <summary>
  ''' Extra formats go in first, then the format found under the "row" prefix, then the one under
  ''' "col". Combine merges them into a renderer that the GetHeight and GetWidth helpers dispose
  ''' after use.
  ''' </summary>
  Public Function GetCellRenderer(ColNode As Node, RowNode As Node, AdditionalFormats() As DataRowFormat) As FormatRenderer
    Dim rn As New FormatRenderer(m_TG)

    If AdditionalFormats IsNot Nothing AndAlso AdditionalFormats.Length > 0 Then
      For i As Integer = 0 To AdditionalFormats.GetUpperBound(0)
        rn.Add(AdditionalFormats(i).Cell)
      Next
    End If

    Dim RowFormat As DataRowFormat = GetFormatByKey("row", RowNode)
    Dim ColFormat As DataRowFormat = GetFormatByKey("col", ColNode)

    ' The default cell format is added only when neither lookup matched, even if extra formats
    ' were given.
    If RowFormat Is Nothing AndAlso ColFormat Is Nothing Then
      rn.Add(m_DefaultFormat.Cell)
    Else
      If RowFormat IsNot Nothing Then rn.Add(RowFormat.Cell)
      If ColFormat IsNot Nothing Then rn.Add(ColFormat.Cell)
    End If

    rn.Combine()

    Return rn
  End Function
  ''' <summary>
  ''' Uses the same stacking as GetCellRenderer, but with one lookup under the given key and the
  ''' Header part of the found or default format; extra formats still contribute their Cell part.
  ''' </summary>
  Public Function GetHeaderRenderer(Key As String, Node As Node, AdditionalFormats() As DataRowFormat) As FormatRenderer
    Dim rn As New FormatRenderer(m_TG)
    If AdditionalFormats IsNot Nothing AndAlso AdditionalFormats.Length > 0 Then
      For i As Integer = 0 To AdditionalFormats.GetUpperBound(0)
        Dim f As ContentFormat = AdditionalFormats(i).Cell
        rn.Add(f)
      Next
    End If

    Dim HeaderFormat As DataRowFormat = GetFormatByKey(Key, Node)
    If HeaderFormat Is Nothing Then
      rn.Add(m_DefaultFormat.Header)
    Else
      rn.Add(HeaderFormat.Header)
    End If
    rn.Combine()
    Return rn
  End Function

  ''' <summary>
  ''' Lookup goes from most to least specific. Example: Key "row", node key "A1", level 2 tries
  ''' "fenriRia1", then "rowlev2", then "row". An empty node key skips the first step. Returns Nothing
  ''' when no key matches. Node must not be Nothing.
  ''' </summary>
  Public Function GetFormatByKey(Key As String, Node As Node) As DataRowFormat
    Dim keyText As String = ""
    Dim drf As DataRowFormat = Nothing

    If Node.Key <> "" Then
      keyText = Key & Node.Key
      If m_Keys.ContainsKey(keyText) Then
        drf = CType(m_Formats(CInt(m_Keys(keyText))), DataRowFormat)
        Return drf
      End If
    End If

    keyText = Key & "lev" & Node.Level
    If m_Keys.ContainsKey(keyText) Then
      drf = CType(m_Formats(CInt(m_Keys(keyText))), DataRowFormat)
    ElseIf m_Keys.ContainsKey(Key) Then
      drf = CType(m_Formats(CInt(m_Keys(Key))), DataRowFormat)
    End If

    Return drf
  End Function

  ''' <summary>
  ''' Affects only an exact key and ignores unknown keys. With CellAlpha in 0..255, opaque red and
  ''' 128 give the cell ARGB(128,255,0,0), while the header gets BGColor unchanged; an omitted or
  ''' out-of-range CellAlpha gives the cell plain BGColor.
  ''' </summary>
  Friend Sub UpdateFormatByKey(Key As String, BGColor As Color, Optional CellAlpha As Integer = -1)
    If m_Keys.ContainsKey(Key) Then 'bgcolor will apply on gridrow and cell
      Dim drf As DataRowFormat = CType(m_Formats(CInt(m_Keys(Key))), DataRowFormat)
      If CellAlpha >= 0 AndAlso CellAlpha <= 255 Then
        If Not drf.Cell.BackgroundFill.Color1.Equals(BGColor) OrElse drf.Cell.BackgroundFill.Color1.A <> CellAlpha Then
          drf.Cell.BackgroundFill.Color1 = Color.FromArgb(CellAlpha, BGColor)
        End If
      Else
        If Not drf.Cell.BackgroundFill.Color1.Equals(BGColor) Then
          drf.Cell.BackgroundFill.Color1 = BGColor
        End If
      End If
      If Not drf.Header.BackgroundFill.Color1.Equals(BGColor) Then
        drf.Header.BackgroundFill.Color1 = BGColor
      End If
      drf = Nothing
    End If
  End Sub

  ''' <summary>
  ''' True exactly when GetFormatByKey would return a format, using the same node key, level and
  ''' plain key checks.
  ''' </summary>
  Friend Function Exist(Key As String, Node As Node) As Boolean
    If Node.Key <> "" AndAlso m_Keys.ContainsKey(Key & Node.Key) Then Return True
    If m_Keys.ContainsKey(Key & "lev" & Node.Level) Then Return True
    If m_Keys.ContainsKey(Key) Then Return True
    Return False
  End Function

  Friend Function Exist(Key As String) As Boolean
    If m_Keys.ContainsKey(Key) Then Return True
    Return False
  End Function

  ''' <summary>
  ''' A rule's m_Style joins the stack as an extra format ahead of the key lookup.
  ''' </summary>
  Public Function GetHeight(g As Graphics, Key As String, Node As Node, Optional Rule As TGRule = Nothing) As Single
    If Rule Is Nothing Then
      Return GetHeight(g, GetHeaderRenderer(Key, Node, Nothing), False)
    Else
      Return GetHeight(g, GetHeaderRenderer(Key, Node, {Rule.m_Style}), False)
    End If
  End Function
  Public Function GetHeight(g As Graphics, ColNode As Node, RowNode As Node, Optional Rule As TGRule = Nothing) As Single
    If Rule Is Nothing Then
      Return GetHeight(g, GetCellRenderer(ColNode, RowNode, Nothing), True)
    Else
      Return GetHeight(g, GetCellRenderer(ColNode, RowNode, {Rule.m_Style}), True)
    End If
  End Function
  ''' <summary>
  ''' The cache slot belongs to the parent format of rn.m_FontHolder, not to the whole stack, so
  ''' stacks sharing that parent share one height. If that parent is at index 3, the first cell call
  ''' measures, say, 18 into m_CellHeights(3), and later calls return 18 without measuring.
  ''' </summary>
  Private Function GetHeight(g As Graphics, rn As FormatRenderer, Cell As Boolean) As Single

    ' A renderer without m_FontHolder gets a fixed height of 10 that is not cached; the renderer
    ' is disposed on every path.
    If rn.m_FontHolder Is Nothing Then rn.Dispose() : Return 10
    Dim fm As ContentFormat = rn.m_FontHolder

    If Cell Then
      If m_CellHeights(fm.m_ParentFormat.m_Index) < 0 Then m_CellHeights(fm.m_ParentFormat.m_Index) = rn.GetHeight(g)
      rn.Dispose()
      Return m_CellHeights(fm.m_ParentFormat.m_Index)
    Else
      If m_HeaderHeights(fm.m_ParentFormat.m_Index) < 0 Then m_HeaderHeights(fm.m_ParentFormat.m_Index) = rn.GetHeight(g)
      rn.Dispose()
      Return m_HeaderHeights(fm.m_ParentFormat.m_Index)
    End If

  End Function


  Public Function GetWidth(g As Graphics, Text As String, Key As String, Node As Node, Optional Rule As TGRule = Nothing) As Single

    If Rule Is Nothing Then
      Return GetWidth(g, Text, GetHeaderRenderer(Key, Node, Nothing), False)
    Else
      Return GetWidth(g, Text, GetHeaderRenderer(Key, Node, {Rule.m_Style}), False)
    End If
  End Function

  Public Function GetWidth(g As Graphics, Text As String, ColNode As Node, RowNode As Node, Optional Rule As TGRule = Nothing) As Single

    If Rule Is Nothing Then
      Return GetWidth(g, Text, GetCellRenderer(ColNode, RowNode, Nothing), True)
    Else
      Return GetWidth(g, Text, GetCellRenderer(ColNode, RowNode, {Rule.m_Style}), True)
    End If
  End Function
  Friend Function GetWidth(g As Graphics, Text As String, DataRowFormats() As DataRowFormat, ColNode As Node, RowNode As Node) As Single
    If DataRowFormats Is Nothing Then
      Return GetWidth(g, Text, GetCellRenderer(ColNode, RowNode, Nothing), True)
    Else
      Return GetWidth(g, Text, GetCellRenderer(ColNode, RowNode, DataRowFormats), True)
    End If
  End Function
  ''' <summary>
  ''' Widths depend on the text, so unlike heights they are measured on every call; the same fixed
  ''' 10 is returned when no m_FontHolder is set.
  ''' </summary>
  Private Function GetWidth(g As Graphics, Text As String, rn As FormatRenderer, Cell As Boolean) As Single
    If rn.m_FontHolder Is Nothing Then rn.Dispose() : Return 10
    Dim w As Single = rn.GetWidth(g, Text)
    rn.Dispose()
    Return w
  End Function


End Class

''' <summary>
''' A keyed pair of formats, one for header cells and one for data cells, each holding a back
''' reference to this object; the header part starts with Draw3D on.
''' </summary>
Friend Class DataRowFormat
  Implements IDisposable

  Private m_TG As TreeGrid

  ''' <summary>
  ''' Stays -1 until GridFormats.Add assigns the list position that the height cache uses.
  ''' </summary>
  Friend m_Index As Integer = -1
  Private m_Key As String
  Private m_Header As ContentFormat
  Private m_Cell As ContentFormat


  Public Sub New(TG As TreeGrid, Key As String)
    m_TG = TG
    m_Key = Key

    m_Header = New ContentFormat(m_TG, Me)
    m_Header.Border.Draw3D = True
    m_Cell = New ContentFormat(m_TG, Me)
  End Sub


  Public Sub Dispose() Implements IDisposable.Dispose
    m_Index = 0
    m_Key = Nothing
    m_TG = Nothing
    m_Cell.Dispose()
    m_Cell = Nothing
    m_Header.Dispose()
    m_Header = Nothing
  End Sub


  Public ReadOnly Property Key As String
    Get
      Return m_Key
    End Get
  End Property


  Public ReadOnly Property Header As ContentFormat
    Get
      Return m_Header
    End Get
  End Property

  Public ReadOnly Property Cell As ContentFormat
    Get
      Return m_Cell
    End Get
  End Property

End Class

''' <summary>
''' Font, background fill and border settings for one part of a DataRowFormat.
''' </summary>
Friend Class ContentFormat
  Implements IDisposable


  Private m_TG As TreeGrid
  Friend m_ParentFormat As DataRowFormat
  Private m_Font As FontFormat
  Private m_BackGroundFill As FillFormat
  Private m_Border As BorderFormat

  Public Sub New(TG As TreeGrid, ParentFormat As DataRowFormat)
    m_TG = TG
    m_ParentFormat = ParentFormat
    m_BackGroundFill = New FillFormat(m_TG)
    m_Border = New BorderFormat(m_TG)
    m_Font = New FontFormat(m_TG)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    m_TG = Nothing
    m_Font.Dispose()
    m_Font = Nothing
    m_BackGroundFill.Dispose()
    m_BackGroundFill = Nothing
    m_Border.Dispose()
    m_Border = Nothing
  End Sub

  ''' <summary>
  ''' With Draw3D set, the skin's grid header background is drawn and the fill is ignored; otherwise
  ''' the fill's brush paints the rectangle.
  ''' </summary>
  Public Overridable Sub DrawBackground(draw As Forms.Drawing, rect As Rectangle)
    If Border.Draw3D Then
      m_TG.Skin.ControlSkin.DrawHeaderBackground(draw, rect, ControlState.Normal, 0, HeaderSubType.Grid, "")
    Else
      Dim b As Brush = BackgroundFill.GetBrush(rect)
      draw.GetGraphics().FillRectangle(b, rect)
      ' Only non-solid brushes are disposed here; a solid brush is left as GetBrush returned it.
      If BackgroundFill.Type <> FillFormat.FillType.Solid Then b.Dispose() : b = Nothing
    End If
  End Sub
  Public ReadOnly Property Font As FontFormat
    Get
      Return m_Font
    End Get
  End Property

  Public ReadOnly Property BackgroundFill As FillFormat
    Get
      Return m_BackGroundFill
    End Get
  End Property

  Public ReadOnly Property Border As BorderFormat
    Get
      Return m_Border
    End Get
  End Property

End Class

End Namespace
