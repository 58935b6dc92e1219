' Keeps an ordered list of column headers for one tree grid, together with the sum of their stored
' widths that TGHeader uses as the unit when scaling to pixels. A collection created as a subset
' lists header objects without taking them over: it neither registers their GUIDs with the grid
' nor becomes their owner. Headers can be found by position, by field name, by GUID through the
' grid's registry, or by a four-field match across all of the grid's collections. WriteToStream
' saves every header not handled by code.
Imports System.IO

Namespace Controls.Grid

  Partial Friend Class TGHeaders
    Private m_Headers As ArrayList = New ArrayList
    ''' <summary>
    ''' Add and the insert methods raise this total and Clear resets it; TGHeader keeps it in step
    ''' when widths change, and MoveToPos leaves it unchanged.
    ''' </summary>
    Private m_CalculatedWidth As Integer = 0
    Private m_IsSubset As Boolean = False
    Private m_TG As TreeGrid
    Private m_IsColumns As Boolean = False

    Friend Sub New(ByVal TG As TreeGrid, ByVal IsColumns As Boolean)
      m_TG = TG
      m_IsColumns = IsColumns
    End Sub

    Friend Sub New(ByVal IsSubset As Boolean, ByVal TG As TreeGrid)
      m_IsSubset = IsSubset
      m_TG = TG
    End Sub

    Friend Class CompareByCaption
      Implements IComparer

      Friend Function Compare(ByVal X As Object, ByVal Y As Object) As Integer Implements IComparer.Compare
        ' Culture-sensitive comparison of captions; Caption is never Nothing because its getter
        ' returns "" instead.
        Return CType(X, TGHeader).Caption.CompareTo(CType(Y, TGHeader).Caption)
      End Function
    End Class

    Friend Sub WriteToStream(ByVal Writer As BinaryWriter)
      ' Layout 33 is the newest that TGHeader.ReadFromStream handles. The count written is that of
      ' the filtered list, so a reader sees only the saved headers.
      Writer.Write(33) 'Version
      'Write only columns which are not handled by code
      Dim HeadersWrite As ArrayList = New ArrayList
      For i As Integer = 0 To m_Headers.Count - 1
        Dim HGhead As TGHeader = Item(i)
        If Not HGhead.IsHandledByCode Then HeadersWrite.Add(HGhead)
      Next
      Writer.Write(HeadersWrite.Count)
      For i As Integer = 0 To HeadersWrite.Count - 1
        Dim H As TGHeader = HeadersWrite.Item(i)
        H.WriteToStream(Writer)
      Next
    End Sub

    ''' <summary>
    ''' Works out how many pixels each wider column must give up so that columns below the minimum
    ''' can be shown at it. Scaled widths 10, 100, 100 have a shortfall of 6; two columns stay above
    ''' 16 after losing 6, so each gives 3. GetWidthRelative then yields 16, 97, 97, still 210 in
    ''' total.
    ''' </summary>
    Friend Function GetDifference(ByVal FromIndex As Integer) As Integer
      If FromIndex < m_Headers.Count Then
        Dim RestWidth As Integer = 0
        For i As Integer = FromIndex To m_Headers.Count - 1
          Dim width As Integer = Me(i).GetWidthRelative()
          If width < TGHeader.m_DefaultMinimumWidth Then RestWidth += (TGHeader.m_DefaultMinimumWidth - width)
        Next

        Dim nDiff As Integer = 0
        If RestWidth > 0 Then
          ' The shortfall is capped at one minimum width when testing which columns can spare it.
          Dim h As Integer = Math.Min(RestWidth, TGHeader.m_DefaultMinimumWidth)
          Dim Count As Integer = 0
          For i As Integer = FromIndex To m_Headers.Count - 1
            If Me(i).GetWidthRelative() - h > TGHeader.m_DefaultMinimumWidth Then Count += 1
          Next
          If Count > 0 Then nDiff = RestWidth / Count
        End If
        Return nDiff
      Else
        Return 0
      End If
    End Function

    Friend Function GetColumnsWidth() As Integer
      Dim cw As Integer = 0
      cw = m_TG.m_HeadersRect.Width

      ' Header rectangle width, less the row indent in Normal style and the vertical scrollbar
      ' width when the scrollbar shows.
      If m_TG.m_Style = m_TG.StyleTypes.Normal Then cw -= m_TG.GetRowIndention(m_TG.m_RowGCHeaders.Count)

      ' CInt(True) is -1, hence Abs; for example 800 - 40 - 17 = 743.
      cw -= Math.Abs(CInt(m_TG.m_ScrollV.Visible)) * m_TG.m_ScrollV.Size.Width
      Return cw
    End Function

    Friend Function GetHeaderByGUID(ByVal GUID As String) As TGHeader
      If m_TG.m_HeaderGUIDs.ContainsKey(GUID) Then
        Return CType(m_TG.m_HeaderGUIDs.Item(GUID), TGHeader)
      Else
        Return Nothing
      End If
    End Function

    Private Function GetHeaderFromFields(ByVal Fieldname As String, ByVal Translation As String, ByVal TranslateFormat As String, ByVal ValueFormat As String) As TGHeader
      Dim returnValue As TGHeader = Nothing
      ' Collections are searched in this fixed order and the first match wins, so a header in the
      ' pool shadows an equal one elsewhere.
      If returnValue Is Nothing Then returnValue = GetColumnInHeaders(m_TG.m_PoolHeaders, Fieldname, Translation, TranslateFormat, ValueFormat)
      If returnValue Is Nothing Then returnValue = GetColumnInHeaders(m_TG.m_RowGCHeaders, Fieldname, Translation, TranslateFormat, ValueFormat)
      If returnValue Is Nothing Then returnValue = GetColumnInHeaders(m_TG.m_ColGCHeaders, Fieldname, Translation, TranslateFormat, ValueFormat)
      If returnValue Is Nothing Then returnValue = GetColumnInHeaders(m_TG.m_MeasuresHeaders, Fieldname, Translation, TranslateFormat, ValueFormat)
      If returnValue Is Nothing Then returnValue = GetColumnInHeaders(m_TG.m_ColumnHeaders, Fieldname, Translation, TranslateFormat, ValueFormat)
      If returnValue Is Nothing Then returnValue = GetColumnInHeaders(m_TG.m_HiddenHeaders, Fieldname, Translation, TranslateFormat, ValueFormat)
      Return returnValue
    End Function
    Private Function GetColumnInHeaders(ByVal h As TGHeaders, ByVal Fieldname As String, ByVal Translation As String, ByVal TranslateFormat As String, ByVal ValueFormat As String) As TGHeader
      Dim returnValue As TGHeader = Nothing
      For i As Integer = 0 To h.Count - 1
        Dim LGHead As TGHeader = h.Item(i)
        ' All four values must match ignoring case; ValueFormat(True) compares the stored format,
        ' not the data-type default.
        If String.Compare(LGHead.Translation, Translation, True) = 0 _
         AndAlso String.Compare(LGHead.FieldName, Fieldname, True) = 0 _
         AndAlso String.Compare(LGHead.m_TranslateFormat, TranslateFormat, True) = 0 _
         AndAlso String.Compare(LGHead.ValueFormat(True), ValueFormat, True) = 0 Then
          returnValue = LGHead
          Exit For
        End If
      Next
      Return returnValue
    End Function

    Friend Sub Add(ByVal h As TGHeader)
      m_Headers.Add(h)
      m_CalculatedWidth += h.GetWidth
      ' A subset only lists the header; a full collection also registers its GUID and becomes its
      ' owner.
      If Not m_IsSubset Then
        AddToHeaderGUIDs(h)
        h.m_Headers = Me
      End If
    End Sub

    Friend Sub InsertAfter(ByVal After As TGHeader, ByVal h As TGHeader)
      Dim idx As Integer = m_Headers.IndexOf(After)
      ' If After is not in the list, idx is -1 and h goes to the front, or is appended when the
      ' list is empty.
      If idx + 1 < m_Headers.Count Then
        m_Headers.Insert(idx + 1, h)
      Else
        m_Headers.Add(h)
      End If
      m_CalculatedWidth += h.GetWidth
      If Not m_IsSubset Then
        AddToHeaderGUIDs(h)
        h.m_Headers = Me
      End If
    End Sub

    Friend Sub MoveToPos(ByVal Index As Integer, ByVal h As TGHeader)
      ' Index counts positions after h has been removed; the width total and GUID registry are
      ' untouched.
      If m_Headers.Contains(h) Then m_Headers.Remove(h)
      If Index < m_Headers.Count Then
        m_Headers.Insert(Index, h)
      Else
        m_Headers.Add(h)
      End If
    End Sub

    Friend Sub InsertBefore(ByVal Before As TGHeader, ByVal h As TGHeader)
      ' Before must be in the list, because its index is where h is inserted.
      Dim idx As Integer = m_Headers.IndexOf(Before)
      m_Headers.Insert(idx, h)
      m_CalculatedWidth += h.GetWidth
      If Not m_IsSubset Then
        AddToHeaderGUIDs(h)
        h.m_Headers = Me
      End If
    End Sub

    Friend Sub Clear()
      'Iniatilize container
      m_Headers.Clear()
      m_CalculatedWidth = 0
    End Sub

    Friend ReadOnly Property Count() As Integer
      Get
        Return m_Headers.Count
      End Get
    End Property

    Default Friend ReadOnly Property Item(ByVal Index As Integer) As TGHeader
      Get
        ' An out-of-range index gives Nothing instead of an exception.
        If Index >= 0 AndAlso Index < m_Headers.Count Then Return CType(m_Headers.Item(Index), TGHeader)
        Return Nothing
      End Get
    End Property
    Default Friend ReadOnly Property Item(ByVal ColumnName As String) As TGHeader
      Get
        For Each lhead As TGHeader In m_Headers
          ' Returns the first header whose field name matches ignoring case.
          If String.Compare(lhead.FieldName, ColumnName, True) = 0 Then Return lhead
        Next
        Return Nothing
      End Get
    End Property

    Friend ReadOnly Property Exists(ByVal ColumnName As String) As Boolean
      Get
        For Each lhead As TGHeader In m_Headers
          If Not lhead Is Nothing AndAlso
           String.Compare(lhead.FieldName, ColumnName, True) = 0 Then
            Return True
          End If
        Next
        Return False
      End Get
    End Property
  End Class

End Namespace
