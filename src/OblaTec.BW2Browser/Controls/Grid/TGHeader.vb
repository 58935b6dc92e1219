' Describes one column of the tree grid and belongs to a TGHeaders collection, through which it
' reaches the grid and the collection's width total. The width is stored in the collection's own
' units, and the sum of those units is tracked in m_CalculatedWidth. GetWidthRelative scales a
' stored width to the pixels available. SetWidth converts a pixel width back and, when the grid
' autosizes, spreads the change over the columns to the right. A caption is either literal text or
' a key that the container's business item translates, and the setters for key, translation and
' field name re-run that translation. ReadFromStream rebuilds a column from a versioned binary
' layout and hands its rules and filters to the grid.
Imports System.IO
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Grid.Filters
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.ControlDataProvider

Namespace Controls.Grid

  Partial Friend Class TGHeaders
    Partial Friend Class TGHeader
      Implements IInternalUpdatableGridColumnInfo
      Friend m_TG As TreeGrid
      Friend Shared m_DefaultWidth As Integer = 100
      ''' <summary>
      ''' Shared, so changing it affects every header; every width clamp below uses this floor.
      ''' </summary>
      Friend Shared m_DefaultMinimumWidth As Integer = 16
      Friend Shared m_DefaultHeight As Integer = 18
      ''' <summary>
      ''' These defaults are returned by ValueFormat only for an untranslated column that has no
      ''' format of its own, chosen by m_DataType.
      ''' </summary>
      Private m_StandardFormatInteger As String = "#,##0"
      Private m_StandardFormatDecimal As String = "#,##0.00"
      Private m_StandardFormatCurrency As String = "#,##0.00"
      Private m_StandardFormatDate As String = "Short Date"
      Friend m_Headers As TGHeaders
      Private m_Rules As ArrayList = New ArrayList
      Private m_Filters As ArrayList = New ArrayList

      ''' <summary>
      ''' False while reading a layout older than 25, which carries no GUID; the random GUID from
      ''' the initializer then stays in place.
      ''' </summary>
      Friend m_HasGUID As Boolean = True
      ''' <summary>
      ''' A new random identifier for each instance, replaced by the stored one in ReadFromStream;
      ''' prefix and postfix partners point back to this column with it.
      ''' </summary>
      Private m_GUID As String = System.Guid.NewGuid.ToString
      Private Property Guid As String Implements IInternalUpdatableGridColumnInfo.Guid, IUpdatableGridColumnInfo.Guid
        Get
          Return m_GUID
        End Get
        Set(ByVal value As String)
          m_GUID = value
        End Set
      End Property

      Private m_HandledByCode As Boolean = False
      Friend Property IsHandledByCode() As Boolean
        Get
          Return m_HandledByCode
        End Get
        Set(ByVal Value As Boolean)
          m_HandledByCode = Value
        End Set
      End Property

      Friend Enum CellType
        Normal = 1
        OverCells = 2
        LeaveEmpty = 3
      End Enum

      Friend Enum Part
        Normal = 1
        Prefix = 2
        Postfix = 3
      End Enum

      Friend m_FieldIndex As Integer = 0 'Key to the database
      Private m_FieldName As String = "" 'fieldname of the database
      Friend m_TranslatedName As String = ""
      Private m_CurrentCaption As String = "" 'Caption
      Private m_CaptionKey As String = "" ' Translated Key
      Friend m_PictureKey As String = "" 'Key of the associated Picture

      ''' <summary>
      ''' Starts at the minimum, not at m_DefaultWidth; it is held in the collection's units, which
      ''' equal pixels only when the total matches the available width.
      ''' </summary>
      Private m_Width As Integer = m_DefaultMinimumWidth 'columnwidth  
      Friend m_Rect As Rectangle
      Friend m_SortAsDatatype As SortAsDataTypes = SortAsDataTypes.asNormal
      Friend m_SortIndex As Integer
      Friend m_SortDesc As Boolean 'ascending or descending sort direction
      Friend m_SortFromOrderBy As Boolean = False
      Friend m_MeasureIndex As Integer = -1
      Friend m_CalculateSum As Boolean = False
      Friend m_CalculateCount As Boolean = False
      Friend m_CalculateAverage As Boolean = False
      Friend m_CalculateMax As Boolean = False
      Friend m_CalculateMin As Boolean = False
      Friend m_CalculateEmpty As Boolean = False
      ''' <summary>
      ''' True when at least one aggregate is requested for this column.
      ''' </summary>
      Friend ReadOnly Property ToCalculate As Boolean
        Get
          Return m_CalculateSum _
            OrElse m_CalculateCount _
            OrElse m_CalculateAverage _
            OrElse m_CalculateMax _
            OrElse m_CalculateMin _
            OrElse m_CalculateEmpty
        End Get
      End Property

      Friend m_Node As TGNodes.Node
      Friend m_DataType As DataTypeEnum
      Friend m_Alignment As TextAlignment
      Friend m_PictureBehaviour As TreeGrid.PictureBehaviour
      Private m_ValueFormat As String = ""
      Friend m_Indent As Boolean = False
      Friend m_Link As Boolean = False
      Private m_ReadOnly As Boolean = False
      Friend m_ConvertRTF As Boolean = False
      Friend m_CellType As CellType = CellType.Normal

      Friend m_FullTranslateStatement As String
      Friend m_TranslateFormat As String = ""
      Private m_Translation As String = ""
      Friend m_TranslationPrefix As String = ""
      ''' <summary>
      ''' GUID of the column that uses this one as its prefix icon or postfix column, or empty; kept
      ''' up to date by the PrefixIconColumn and PostfixColumn setters.
      ''' </summary>
      Friend m_IsPrePostfixColumnOf As String = ""

      Private m_PrefixIconColumn As TGHeader
      ''' <summary>
      ''' Filled from the stream as GUID strings, separately from the object references in
      ''' m_PrefixIconColumn and m_PostfixColumn.
      ''' </summary>
      Friend m_PrefixIconColumnGUID As String = ""
      Private m_PostfixColumn As TGHeader
      Friend m_PostfixColumnGUID As String = ""
      Friend m_ColumnsFilter As ColumnFilter

      Friend ReadOnly Property Index() As Integer
        Get
          ' Position in the owning collection, or -1 when the collection does not contain this
          ' header; the width logic uses it to find the columns to the right.
          Return m_Headers.m_Headers.IndexOf(Me)
        End Get
      End Property


      Friend Property Translation() As String
        Get
          Return m_Translation
        End Get
        Set(ByVal Value As String)
          ' Only a real change re-runs SetCaption, so assigning the same text does not query the
          ' business item again.
          If m_Translation <> Value Then
            m_Translation = Value
            SetCaption()
          End If
        End Set
      End Property

      Friend Property [ReadOnly]() As Boolean
        Get
          ' A translation that contains a backslash, for example "A\B", makes the column editable
          ' whatever m_ReadOnly holds.
          If InStr(m_Translation, "\") > 0 Then
            Return False
          Else
            Return m_ReadOnly
          End If
        End Get
        Set(ByVal Value As Boolean)
          m_ReadOnly = Value
        End Set
      End Property

      Friend Property [ValueFormat](Optional ByVal Origin As Boolean = False) As String Implements IUpdatableGridColumnInfo.ValueFormat
        Get
          ' Origin = True, an explicit format or any translation returns the raw m_ValueFormat,
          ' which may be empty. Otherwise the data type picks a default, so an untranslated
          ' tDecimal column with no format gives "#,##0.00".
          If Origin OrElse m_ValueFormat <> "" OrElse m_Translation <> "" OrElse m_TranslationPrefix <> "" Then
            Return m_ValueFormat
          End If
          Select Case m_DataType
            Case DataTypeEnum.tInteger
              Return m_StandardFormatInteger
            Case DataTypeEnum.tDecimal
              Return m_StandardFormatDecimal
            Case DataTypeEnum.tDate
              Return m_StandardFormatDate
            Case Else
              Return m_ValueFormat
          End Select
        End Get
        Set(ByVal Value As String)
          m_ValueFormat = Value
        End Set
      End Property

      Friend Property [TranslateFormat]() As String Implements IUpdatableGridColumnInfo.TranslateFormat
        Get
          Return m_TranslateFormat
        End Get
        Set(ByVal Value As String)
          m_TranslateFormat = Value
        End Set
      End Property

      Friend Property [Link]() As Boolean Implements IUpdatableGridColumnInfo.Link
        Get
          Return m_Link
        End Get
        Set(ByVal Value As Boolean)
          m_Link = Value
        End Set
      End Property

      Friend Property Caption() As String
        Get
          Return If(m_CurrentCaption, "")
        End Get
        Set(ByVal Value As String)
          ' A literal caption switches translation off and becomes its own key, so a later
          ' SetCaption keeps the text as it is.
          If m_CurrentCaption <> Value Then
            m_IsCaptionToTranslate = False
            m_CurrentCaption = Value
            m_CaptionKey = m_CurrentCaption
          End If
        End Set
      End Property
      Friend Property CaptionKey() As String Implements IUpdatableGridColumnInfo.CaptionKey
        Get
          Return m_CaptionKey
        End Get
        Set(ByVal Value As String)
          If m_CaptionKey <> Value Then
            ' A key marks the caption as translatable, and SetCaption then replaces the visible
            ' text with the business item's translation of that key.
            m_IsCaptionToTranslate = True
            m_CaptionKey = Value
            SetCaption()
          End If
        End Set
      End Property

      Friend Property FieldName() As String Implements IUpdatableGridColumnInfo.FieldName
        Get
          Return If(m_FieldName, "")
        End Get
        Set(ByVal Value As String)
          If m_FieldName <> Value Then
            m_FieldName = Value
            SetCaption()
          End If
        End Set
      End Property


      ' "Me.RowGCHeaders.Exists(LGHead.Translation)" is True for not final columns for example for the State column that can have "NRW\Total NRW"
      Friend Property IsGetData() As Boolean
        Get
          ' Set by code or read from layout 33 and later; GetData combines it with visibility.
          Return m_GetData
        End Get
        Set(ByVal Value As Boolean)
          m_GetData = Value
        End Set
      End Property
      Friend ReadOnly Property GetData() As Boolean
        Get
          ' A column handled by code never loads data; any other column loads when it is visible,
          ' or when IsGetData is True even though it is hidden.
          Return Not IsHandledByCode AndAlso (IsVisible OrElse IsGetData)
        End Get
      End Property
      Friend ReadOnly Property IsHidden() As Boolean
        Get
          Return m_Headers Is m_TG.m_HiddenHeaders
        End Get
      End Property
      Friend ReadOnly Property IsVisible() As Boolean
        Get
          ' Visibility depends only on which collection owns the header: it must be neither the
          ' grid's pool nor its hidden collection.
          Return m_Headers IsNot m_TG.m_PoolHeaders AndAlso Not IsHidden
        End Get
      End Property

      Private m_GetData As Boolean = False
      '  As the Rules are only used on the Visible columns so only calculate them if the column HasRules 
      ' This is used usually to set the color of the column
      Friend ReadOnly Property HasRules() As Boolean
        Get
          Return m_Rules.Count > 0
        End Get
      End Property

      Friend Function GetMaxWidth(ByVal MinusWidth As Integer) As Integer
        ' Reserves the minimum width for every column to the right; with 5 headers and this one at
        ' index 1, that is 3 * 16 = 48.
        Dim WidthAfterColumns As Integer = (m_Headers.Count - Me.Index - 1) * m_DefaultMinimumWidth
        Dim RowIndentWidth As Integer = 0
        If m_Headers.m_TG.m_Style = m_Headers.m_TG.StyleTypes.Normal Then RowIndentWidth = m_Headers.m_TG.GetRowIndention(m_Headers.m_TG.m_RowGCHeaders.Count)
        ' In Normal style GetColumnsWidth has already taken the row indent off, and subtracting
        ' (MinusWidth - RowIndentWidth) adds it back. The result is the header rectangle minus the
        ' scrollbar, MinusWidth and the reserve.
        Return m_Headers.GetColumnsWidth - (MinusWidth - RowIndentWidth) - WidthAfterColumns
      End Function

      Friend Function HasCaptionTranslation() As Boolean
        ' A caption key counts as a translation without a lookup; otherwise the checked lookup
        ' must return something other than empty or the not-found marker.
        If m_CaptionKey <> "" Then
          Return True
        End If
        Dim t As String = GetCaption(True)
        Return t <> "" AndAlso t <> TranslationCache.NO_TRANSLATION_FOUND
      End Function


      ''' <summary>
      ''' Gives the scaled width for display, never below the minimum. Columns from FromIndex on
      ''' that are wider than the minimum give up DiffH pixels (from TGHeaders.GetDifference) but
      ''' keep at least the minimum: width 100 with DiffH 3 gives 97, and width 18 gives 16.
      ''' </summary>
      Friend Function GetWidthRelative(ByVal FromIndex As Integer, ByVal DiffH As Integer) As Integer
        Dim w As Integer = GetWidthRelative()
        If w < m_DefaultMinimumWidth Then
          Return m_DefaultMinimumWidth
        ElseIf DiffH > 0 AndAlso w > m_DefaultMinimumWidth AndAlso Index >= FromIndex Then
          Return Math.Max(m_DefaultMinimumWidth, w - DiffH)
        End If
        Return w
      End Function

      Friend Function GetWidthRelative() As Integer
        ' Scales the stored width by available pixels over the collection total, which must be
        ' nonzero; the / yields a Double that is rounded back to Integer. Width 100 with 600
        ' pixels and a total of 400 gives 150.
        Return m_Width * m_Headers.GetColumnsWidth / m_Headers.m_CalculatedWidth
      End Function

      Friend Function GetWidth() As Integer
        Return m_Width
      End Function

      Friend Sub SetWidth(ByVal Value As Integer)
        ' Without an owning collection there is no total to keep and nothing to redistribute.
        If m_Headers Is Nothing Then
          m_Width = Value
        Else
          ' An autosized column receives pixels and stores units: 150 pixels with 600 available
          ' and a total of 400 stores 100.
          If IsAutosize() Then Value = Value / m_Headers.GetColumnsWidth * m_Headers.m_CalculatedWidth
          ' Refuses the change when the column would grow while every column to its right is
          ' already at the minimum and cannot give up space.
          If m_Width <> Value AndAlso
           Not IsNotAbleToAusosize(Index + 1, Value) Then
            ' Positive when the column shrinks. The total drops by this amount, and AutoSize hands
            ' it to the columns to the right so the total comes back as far as the minimum allows.
            ' Without autosize only the total changes.
            Dim Difference As Integer = m_Width - Value
            m_Headers.m_CalculatedWidth -= m_Width - Value
            m_Width = Value
            AutoSize(Index + 1, Difference)
          End If
        End If
      End Sub

      Private Sub ValidateWidth()
        ' Zero or negative widths, from a stream or a caller, become the minimum.
        If m_Width <= 0 Then m_Width = m_DefaultMinimumWidth
      End Sub

      Private Function AdjustWidth(ByVal H As TGHeader, ByVal Difference As Integer, Optional ByRef MinColsCount As Integer = 0) As Integer
        ' Applies Difference to H, clamps the result at the minimum, counts such clamps in
        ' MinColsCount, keeps the collection total in step, and returns the change actually
        ' applied. Width 20 with -10 ends at 16 and returns -4.
        Dim old As Integer = H.m_Width

        H.m_Width += Difference
        If H.m_Width < m_DefaultMinimumWidth Then
          H.m_Width = m_DefaultMinimumWidth
          MinColsCount += 1
        End If

        m_Headers.m_CalculatedWidth -= old - H.m_Width

        Return H.m_Width - old
      End Function
      Private Sub AutoSize(ByVal FromIndex As Integer, ByVal Difference As Integer)
        If IsAutosize() AndAlso FromIndex < m_Headers.Count Then
          'Try to keep them to the same size each other. Entries of AutoSizeWidth
          Dim RealDiff As Integer = 0
          ' The rounded division gives 3 when 10 is spread over 3 columns. A difference too small
          ' for one pixel per column, such as 1 over 3, gives 0, and nothing is distributed.
          Dim DiffPerCol As Integer = Difference / (m_Headers.Count - FromIndex)
          If DiffPerCol = 0 Then
            Exit Sub
          Else
            'saturates at m_DefaultMinimumWidth
            For i As Integer = FromIndex To m_Headers.Count - 1
              RealDiff += AdjustWidth(m_Headers(i), DiffPerCol)
            Next
          End If
          ' The part that clamping or rounding left over; 10 over 3 columns applies 9, leaving 1.
          DiffPerCol = Difference - RealDiff
          If DiffPerCol = 0 Then
            Return
          End If

          Dim j As Integer = FromIndex
          ' Reduces the remainder to a single step of +1 or -1.
          DiffPerCol /= Math.Abs(DiffPerCol)
          Dim i2 As Integer = 0
          ' Walks the columns one pixel at a time and wraps around to FromIndex. i2 counts columns
          ' clamped at the minimum during one pass, and a pass in which all of them clamp ends the
          ' loop because none can shrink further.
          While RealDiff <> Difference
            Dim C_col = m_Headers(j)
            j = j + 1
            RealDiff += AdjustWidth(C_col, DiffPerCol, i2)
            If j >= m_Headers.Count Then
              If i2 = m_Headers.Count - FromIndex Then
                Exit While
              Else
                i2 = 0
                j = FromIndex
              End If
            End If
          End While
        End If
      End Sub

      Private Function IsNotAbleToAusosize(ByVal FromIndex As Integer, ByVal Value As Integer) As Boolean
        ' True only under autosize, when Value does not shrink the column and every column from
        ' FromIndex is at or below the minimum. For the last column the count of following columns
        ' is 0, so growing it is always refused; without autosize the result is False.
        If IsAutosize() Then
          'iterate until the end of headers
          Dim Count As Integer = 0
          For i As Integer = FromIndex To m_Headers.Count - 1
            Dim H As TGHeader = m_Headers.Item(i)
            If H.m_Width <= m_DefaultMinimumWidth Then Count += 1
          Next

          If Value >= m_Width AndAlso Count = m_Headers.Count - FromIndex Then Return True
        End If
      End Function
      Private Function IsAutosize() As Boolean
        ' Autosizing applies only to a column collection of a non-OLAP grid with AutosizeColumns
        ' on; every other case returns False.
        If m_Headers IsNot Nothing AndAlso m_Headers.m_TG.AutosizeColumns AndAlso m_Headers.m_TG.Style <> m_Headers.m_TG.StyleTypes.OLAP AndAlso m_Headers.m_IsColumns Then Return True
      End Function

      Public Overrides Function ToString() As String
        Return Caption & " (" & FieldName & ")"
      End Function

      Friend Sub SetCaption()
        ' Without a business item, a translatable caption keeps its previous text.
        If m_IsCaptionToTranslate Then
          If m_TG.Container.BusinessItem IsNot Nothing Then m_CurrentCaption = GetCaption(False)
        Else
          m_CurrentCaption = m_CaptionKey
        End If

      End Sub


      Friend m_IsCaptionToTranslate As Boolean = True
      Private Function GetCaption(ByVal Check As Boolean) As String
        Dim Caption As String = ""
        Dim TranslateFormat As String = m_TranslateFormat
        ' Picture-name formats are cleared before the lookup; "[{Dimension_Picturename}]" matches
        ' ignoring case, while "PictureName" must match exactly.
        If TranslateFormat <> "" Then
          If String.Compare(TranslateFormat, "[{Dimension_Picturename}]", True) = 0 _
           OrElse String.Compare(TranslateFormat, "PictureName") = 0 Then
            TranslateFormat = ""
          End If
        End If
        If m_CaptionKey <> "" Then
          Caption = m_TG.Container.BusinessItem.GetCaptionByKey(m_CaptionKey, m_FieldName, m_Translation, TranslateFormat)
        Else
          'Check only true for getting the data, so that it invokes CallDatabase at the right moment
          If Check Then
            ' In check mode a field without a language-specific caption yields empty, which
            ' HasCaptionTranslation reads as no translation.
            If Not m_TG.Container.BusinessItem.HasLanguageSpecificCaption(m_FieldName, m_Translation, TranslateFormat) Then
              Return ""
            End If
            ' A field name that contains "2" after its first character gets a further test. If its
            ' configured table name also ends in "2", and the translation entry has a nonzero ID
            ' and a field starting with "*", the caption counts as missing.
            If m_FieldName.IndexOf("2"c) > 0 Then
              Dim TBL As String = m_TG.Container.ControlDataProvider.Portal.ConfigurationInfo.GetTableByColumn(FieldName)
              If Not String.IsNullOrEmpty(TBL) AndAlso TBL.EndsWith("2") Then
                Dim TranslationItem As TranslationCache.TranslationCacheItem = m_TG.Container.ControlDataProvider.Portal.Translation(m_FieldName)
                If TranslationItem.ID <> 0 AndAlso TranslationItem.Field.StartsWith("*") Then
                  Return ""
                End If
              End If
            End If
          End If
          Caption = m_TG.Container.BusinessItem.GetLanguageSpecificCaption(FieldName, Translation, TranslateFormat)
        End If
        Return Caption
      End Function

      Friend Property PrefixIconColumn As TGHeader
        Get
          Return m_PrefixIconColumn
        End Get
        Set(ByVal Value As TGHeader)
          ' Clears the back-reference on the previous partner, then points the new partner at this
          ' column's GUID; Nothing simply unlinks.
          If m_PrefixIconColumn IsNot Nothing Then m_PrefixIconColumn.m_IsPrePostfixColumnOf = ""
          m_PrefixIconColumn = Value
          If Value IsNot Nothing Then Value.m_IsPrePostfixColumnOf = m_GUID
        End Set
      End Property
      Friend Property PostfixColumn As TGHeader
        Get
          Return m_PostfixColumn
        End Get
        Set(ByVal Value As TGHeader)
          If m_PostfixColumn IsNot Nothing Then m_PostfixColumn.m_IsPrePostfixColumnOf = ""
          m_PostfixColumn = Value
          If Value IsNot Nothing Then Value.m_IsPrePostfixColumnOf = m_GUID
        End Set
      End Property
      Friend Sub New(ByVal Headers As TGHeaders)
        m_TG = Headers.m_TG
        m_Headers = Headers
      End Sub

      ''' <summary>
      ''' Builds a header from a stream and adds its width to the collection's total itself.
      ''' </summary>
      Friend Sub New(ByVal Headers As TGHeaders, ByVal Version As Integer, ByVal Reader As BinaryReader)
        m_TG = Headers.m_TG
        m_Headers = Headers
        ReadFromStream(Version, Reader)
        m_Headers.m_CalculatedWidth += m_Width
      End Sub

      Friend Sub ReadFromStream(ByVal Version As Integer, ByVal Reader As BinaryReader)
        ' Fields are read in a fixed order gated by Version. Each branch must match that version's
        ' layout byte for byte, or every later read shifts.
        m_HasGUID = False
        m_FieldName = Reader.ReadString
        If Version > 11 Then
          m_TranslatedName = Reader.ReadString
        End If

        If Version < 17 Then
          ' Layouts before 17 held 100 description strings; they are read only to move past them.
          Dim OldDescriptions = New String(99) {}
          For i As Integer = 0 To 99
            OldDescriptions(i) = Reader.ReadString
          Next
        Else
          m_CaptionKey = Reader.ReadString
        End If

        m_Width = Reader.ReadInt32
        ' A zero or negative stored width becomes 100 here, before ValidateWidth runs at the end.
        If m_Width <= 0 Then m_Width = 100
        ' Only layout 10 has an extra byte at this point, and it is skipped.
        If Version = 10 Then Reader.ReadByte()
        m_SortIndex = Reader.ReadInt32
        ' Bytes become Booleans here and below: nonzero means True.
        m_SortDesc = Reader.ReadByte
        If Version > 13 Then m_Indent = Reader.ReadByte

        If Version > 0 Then
          m_DataType = CType(Reader.ReadInt16, DataTypeEnum)
          If Version > 1 Then m_Alignment = Reader.ReadInt16
          If Version > 2 Then m_PictureBehaviour = CType(Reader.ReadInt16, TreeGrid.PictureBehaviour)
          Dim OldValueFormat As String = ""       'Value format is currency for the currency; For other it has no meaning any more ;  5 should be 7 but leave it for sake of taste
          If Version > 3 Then
            If Version > 6 Then
              m_ValueFormat = Reader.ReadString
              m_TranslateFormat = Reader.ReadString
              ' Layouts before 18 used single brackets, and each bracket gains a brace, so
              ' "[Name]" becomes "[{Name}]". A token already stored as "[{CurrentLanguage}]" would
              ' become "[{{CurrentLanguage}}]", which the third replacement turns back.
              If Version < 18 Then
                m_TranslateFormat = Replace(m_TranslateFormat, "[", "[{")
                m_TranslateFormat = Replace(m_TranslateFormat, "]", "}]")
                'Only the currency was reading in the database, although other fields were present.
                m_TranslateFormat = Replace(m_TranslateFormat, "[{{CurrentLanguage}}]", "[{CurrentLanguage}]")
              End If
            Else
              OldValueFormat = Reader.ReadString
            End If
          End If
          If Version > 4 Then
            m_Translation = Reader.ReadString
          End If
          ' Layouts 4 to 6 held a single format string. It becomes the value format for an
          ' untranslated column and the translate format otherwise; below layout 4 both end up
          ' empty.
          If Version < 7 Then
            If Translation = "" Then
              m_ValueFormat = OldValueFormat
              m_TranslateFormat = ""
            Else
              m_ValueFormat = ""
              m_TranslateFormat = OldValueFormat
            End If
          End If

          If Version > 5 Then
            'Columns Rules (when this changes into Color)
            Dim Count As Integer = Reader.ReadInt16

            If Count > 0 Then
              For i As Integer = 1 To Count
                Dim Rule As New TGRules.TGRule(m_Headers.m_TG)
                Rule.Header(True) = Me
                Rule.ReadFromStream(Version, Reader)
                If Version > 14 Then
                  ' The index read from the stream is saved before the rule joins the grid's rule
                  ' list and written back afterwards, so the stored value is the one that remains.
                  Dim LbeforeIndex As Integer = Rule.Index
                  m_Headers.m_TG.m_Rules.Add(Rule)
                  Rule.Index = LbeforeIndex
                Else
                  m_Headers.m_TG.m_Rules.Add(Rule)
                End If
              Next
            End If
            If Version > 22 Then
              Count = Reader.ReadInt16
              If Count > 0 Then
                ' A stored filter list replaces any filters the header already had.
                m_Filters = New ArrayList
                For i As Integer = 0 To Count - 1
                  Dim LFilterObject As New FilterControl(m_Headers.m_TG)
                  LFilterObject.m_Header = Me
                  ' Each filter gets its input control from the app's control factory and takes
                  ' its visibility from the grid's ShowFilters. It reports property changes to the
                  ' grid and is listed both here and in the grid's filter controls.
                  LFilterObject.Control = CType(m_Headers.m_TG.m_App.Controls.CreateInstance("InputControl", m_Headers.m_TG), InputControl)
                  LFilterObject.ReadFromStream(Reader)
                  LFilterObject.Control.Visible = m_Headers.m_TG.ShowFilters
                  AddHandler LFilterObject.PropertyChanged, AddressOf m_Headers.m_TG.FilterControlPropertyChanged
                  m_Filters.Add(LFilterObject)
                  m_Headers.m_TG.m_FilterControls.Add(LFilterObject)
                Next
              End If
            End If
          End If
          If Version > 7 Then
            m_CalculateSum = Reader.ReadByte
            m_CalculateCount = Reader.ReadByte
            m_CalculateAverage = Reader.ReadByte
          End If
          If Version > 8 Then
            m_Link = Reader.ReadByte
          End If
          If Version > 23 Then
            m_ReadOnly = Reader.ReadByte
          Else
            ' Layouts 13 to 23 hold a byte here that is skipped, and the column is made editable.
            If Version > 12 Then Reader.ReadByte()
            m_ReadOnly = False
          End If
          If Version > 15 Then
            m_SortAsDatatype = CType(Reader.ReadByte, SortAsDataTypes)
            ' Out-of-range values from the stream fall back to asNormal.
            Select Case m_SortAsDatatype
              Case SortAsDataTypes.asNormal To SortAsDataTypes.asDate
              Case Else
                m_SortAsDatatype = SortAsDataTypes.asNormal
            End Select
          End If

          If Version > 18 Then m_ConvertRTF = Reader.ReadByte
          If Version > 21 Then m_FullTranslateStatement = Reader.ReadString
          ' Only layouts from 25 store the GUID; older streams keep the random one and leave
          ' m_HasGUID False.
          If Version > 24 Then
            m_HasGUID = True
            m_GUID = Reader.ReadString
          End If
          If Version > 27 Then m_PictureKey = Reader.ReadString
          If Version > 28 Then m_TranslationPrefix = Reader.ReadString
          If Version > 29 Then
            m_PrefixIconColumnGUID = Reader.ReadString
            m_PostfixColumnGUID = Reader.ReadString
          End If
        End If
        ' These fields sit after the Version > 0 block and are read for every version that has
        ' them.
        If Version > 30 Then
          m_CalculateMax = Reader.ReadByte
          m_CalculateMin = Reader.ReadByte
        End If
        If Version > 31 Then m_CalculateEmpty = Reader.ReadByte
        If Version > 32 Then m_GetData = Reader.ReadBoolean

        ' The width is validated again, and the caption is translated only after every field
        ' SetCaption reads has been loaded.
        ValidateWidth()
        SetCaption()
      End Sub

      Friend Sub WriteUserSetting(ByVal bw As BinaryWriter)
        ' The order and types (Int32 sort index, byte direction, Int32 width) must match
        ' ReadUserSetting.
        bw.Write(m_SortIndex)
        bw.Write(CByte(m_SortDesc))
        ValidateWidth()
        bw.Write(m_Width)
      End Sub

      Friend Sub ReadUserSetting(ByVal br As BinaryReader, ByVal Version As Integer)
        m_SortIndex = br.ReadInt32
        m_SortDesc = br.ReadByte
        m_Width = br.ReadInt32
        ValidateWidth()
      End Sub

      Friend Sub AddRule(ByVal Rule As TGRules.TGRule)
        m_Rules.Add(Rule)
      End Sub

      Friend Sub RemoveRule(ByVal Rule As TGRules.TGRule)
        m_Rules.Remove(Rule)
      End Sub

      Friend Sub AddFilter(ByVal Filter As FilterControl)
        m_Filters.Add(Filter)
        ' Keeps the filter's back-reference in step with the list; RemoveFilter clears it.
        Filter.m_Header = Me
      End Sub

      Friend Sub RemoveFilter(ByVal filter As FilterControl)
        m_Filters.Remove(filter)
        filter.m_Header = Nothing
      End Sub

    End Class
  End Class
End Namespace
