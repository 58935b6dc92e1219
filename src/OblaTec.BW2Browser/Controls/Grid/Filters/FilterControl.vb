' Binds one filter input on a TreeGrid to a BusinessProperty that holds the entered value, and
' places its InputControl as fractions of the grid width so it scales when the grid is resized.
' SetProp picks the kind of property from the explicit datatype, the filter type, the browse
' target or the column header, and setting Type, Datatype or BrowseGUID rebuilds it. Filters are
' saved and restored through a versioned binary layout, and older layouts are still read, with
' legacy operator text mapped onto a FilterOperator plus a complement flag. Control must be
' assigned before ReadFromStream, the Resize methods, SetCaption or SetProp are called, since all
' of them use m_Control. Value changes of the current property are passed on as PropertyChanged.
Imports System.IO

Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace Controls.Grid.Filters
Friend Class FilterControl

#Region "Classes"

  ''' <summary>
  ''' Field and SQLStatement filters take typed input, while SwitchTrue and SwitchFalse are boolean
  ''' switches; HasValue judges each kind differently.
  ''' </summary>
  Public Enum FilterType As Byte
    Field
    SQLStatement
    SwitchTrue
    SwitchFalse
  End Enum

  ''' <summary>
  ''' Empty means no explicit datatype, so SetProp falls back to the browse target or the header's
  ''' data type.
  ''' </summary>
  Public Enum FilterDatatypes
    Empty = 0
    Text
    Number
    [Date]
    DateTime
    Tristate
  End Enum
#End Region

#Region "Objects"

  Private m_Control As InputControl
  Private WithEvents m_Prop As BusinessProperty
  Private m_BrowseInfo As IBrowseable

#End Region

#Region "Fields"

  ''' <summary>
  ''' Identifies the filter in the stream; the constructor fills it and ReadFromStream overwrites
  ''' it.
  ''' </summary>
  Friend m_GUID As String = ""
  Private m_BItem As BusinessItem
  Private m_TG As TreeGrid
  Friend m_Header As TGHeaders.TGHeader
  Private m_Field As String = ""
  Private m_Translation As String = ""
  Private m_Format As String = ""
  Friend m_DefaultFilterCaptionKey As String = "Filter"
  Private m_CaptionKey As String = ""
  Private m_Type As FilterType = FilterType.SQLStatement
  Private m_LocalOperator As FilterOperator = FilterOperator.likemid
  ''' <summary>
  ''' Inverts m_LocalOperator, so "&lt;&gt;" is stored as equal with the complement set to True.
  ''' </summary>
  Private m_LocalOperatorComplement As Boolean = False
  Private m_Datatype As FilterDatatypes = FilterDatatypes.Empty
  Private m_Statement As String = ""
  ''' <summary>
  ''' Top is in pixels, while the two dividers hold left and width as fractions of the grid width,
  ''' e.g. 0.25 on an 800 pixel grid gives 200.
  ''' </summary>
  Friend m_Top As Integer = 0
  Friend m_LeftDivider As Double
  Private m_WidthDivider As Double

#End Region

#Region "Events"

  Public Event PropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)

#End Region

#Region "Constructors"

  Public Sub New(ByVal TG As TreeGrid)
    MyBase.New()

    m_TG = TG
    ' The container's business item is used for captions, for building properties and for looking
    ' up browse targets.
    m_BItem = TG.Container.BusinessItem
    ' The field initializer leaves m_GUID empty, so each new filter gets a fresh GUID here.
    If m_GUID = "" Then m_GUID = System.Guid.NewGuid.ToString
  End Sub

#End Region

#Region "Sub"

  Public Sub ResizeSize(ByVal NewWidth As Integer)
    ' The width comes from the stored fraction and the current grid width; the height is kept.
    m_Control.Size = New Size(Width(NewWidth), m_Control.Size.Height)
  End Sub
  Public Sub ResizePosition(ByVal NewWidth As Integer, ByVal LeftOffset As Integer)
    ' LeftOffset is added to the computed left; the vertical position is kept.
    m_Control.Position = New Point(Me.Left(NewWidth) + LeftOffset, m_Control.Position.Y)
  End Sub

  ''' <summary>
  ''' With no caption key but a field, the caption is built from field, translation and format;
  ''' otherwise the key is looked up only if it exists. An empty result falls back to the default
  ''' key, which is then also stored in m_CaptionKey.
  ''' </summary>
  Friend Sub SetCaption()
    Dim Found As Boolean = False
    Dim Key As String = m_CaptionKey.Trim

    If Key = "" AndAlso m_Field.Trim <> "" Then
      Found = True
    Else
      Found = m_BItem.CaptionExists(Key)
    End If
    If Found Then
      Key = If(m_BItem.GetCaptionByKey(Key, m_Field, m_Translation, m_Format), "")
    End If
    If Key.Trim = "" Then
      m_CaptionKey = m_DefaultFilterCaptionKey
      Key = m_BItem.GetCaptionByKey(m_CaptionKey)
    End If

    m_Control.CurrentCaption = Key

  End Sub

  ''' <summary>
  ''' Resolves the caption exactly as SetCaption does, including resetting m_CaptionKey, then
  ''' appends the field, e.g. caption "Name" and field "Lastname" give "Name (local Lastname)".
  ''' </summary>
  Public Function GetDescription() As String
    Dim Key As String = m_CaptionKey.Trim
    Dim Found As Boolean = False

    If Key = "" AndAlso m_Field.Trim <> "" Then
      Found = True
    Else
      Found = m_BItem.CaptionExists(Key)
    End If
    If Found Then
      Key = If(m_BItem.GetCaptionByKey(Key, m_Field, m_Translation, m_Format), "")
    End If
    If Key.Trim = "" Then
      m_CaptionKey = m_DefaultFilterCaptionKey
      Key = m_BItem.GetCaptionByKey(m_CaptionKey)
    End If

    ' The comparison with "all columns" ignores case and surrounding spaces.
    If Not m_Field.Trim = "" AndAlso Not Field.ToLower(System.Globalization.CultureInfo.InvariantCulture).Trim = "all columns" Then
      Key = Key + " (local " & m_Field & ")"
    End If
    Return Key
  End Function

  ''' <summary>
  ''' Writes the version byte 16 first, then the values in the exact order ReadFromStream reads for
  ''' version 13 and later; the numeric trailing comments tag each value. Any change in order needs
  ''' a new version and a matching reader branch.
  ''' </summary>
  Public Sub WriteToStream(ByVal Writer As BinaryWriter)
    Writer.Write(CByte(16))
    Writer.Write(If(m_GUID, ""))   '16
    Writer.Write(CByte(m_Type))    '13
    Writer.Write(If(m_Field, ""))  '0
    Writer.Write(If(m_Format, ""))   '12
    Writer.Write(If(m_Translation, ""))  '11
    Writer.Write(CByte(m_LocalOperator))   '0
    ' BrowseGUID returns an empty string when no browse target is set.
    Writer.Write(If(BrowseGUID, ""))   '1 -> BusObj
    Writer.Write(If(m_Statement, ""))  '10
    Writer.Write(m_Top)  '2
    Writer.Write(m_LeftDivider)  '3
    Writer.Write(m_WidthDivider)   '4
    Writer.Write(m_Control.CaptionWidth)   '5
    Writer.Write(If(m_CaptionKey, ""))   '14
    ' Written as a 4-byte integer; the reader takes it only for versions above 15.
    Writer.Write(CInt(m_Datatype)) 'First version with datatype
  End Sub

  ''' <summary>
  ''' The leading version byte selects the layout: below 13 a legacy layout with fields gated by
  ''' version and operators as text, from 13 the WriteToStream order, with the type byte from 14 and
  ''' the caption key from 15. Both paths end by positioning the control and rebuilding the
  ''' property.
  ''' </summary>
  Public Sub ReadFromStream(ByVal reader As BinaryReader)
    Dim Version As Integer
    Dim temp As String
    Dim IntTmp As Integer
    Dim TempLocOp As Boolean

    Version = reader.ReadByte

    If Version < 13 Then
      If Version > 9 Then
        m_GUID = reader.ReadString
      Else
        ' Versions up to 9 store no GUID, so a new one is made.
        m_GUID = Guid.NewGuid.ToString
      End If
      ' Goes through the Field setter, so a name in parentheses is extracted.
      Field = reader.ReadString
      If Version > 10 Then
        ' Consumes the byte that versions 11 and 12 store at this position.
        TempLocOp = (reader.ReadByte <> 0)
        If Version > 11 Then
          m_Format = reader.ReadString
          m_Translation = reader.ReadString
          ' A translation stored without a format gets "Medium".
          If Not m_Translation = "" AndAlso m_Format = "" Then m_Format = "Medium"
        End If
      End If
      temp = reader.ReadString
      ' Bare "like" and "not like" are normalised to the prefix forms so the Select below can map
      ' them.
      If temp.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "like" Then
        temp = "LIKE Text*"
      ElseIf temp.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "not like" Then
        temp = "NOT LIKE Text*"
      End If
      BrowseGUID = reader.ReadString
      If Version > 8 Then m_Statement = reader.ReadString
      m_Top = reader.ReadInt32()
      m_LeftDivider = reader.ReadDouble
      m_WidthDivider = reader.ReadDouble
      ' Caption width exists only from version 8 on.
      If Version > 7 Then m_Control.CaptionWidth = reader.ReadInt32
      ' One hundred strings are read only to move the reader past them.
      Dim tmp(99) As String

      For IntTmp = 0 To 99
        tmp(IntTmp) = reader.ReadString
      Next

      ' The legacy type follows the field name: "sqlstatement" in any case gives an SQL filter.
      If String.Equals(Field, "sqlstatement", System.StringComparison.InvariantCultureIgnoreCase) Then
        m_Type = FilterType.SQLStatement
      Else
        m_Type = FilterType.Field
      End If

      ' Maps legacy operator text to operator and complement, e.g. "not like *text" gives likeend
      ' with complement True. Unmatched text leaves both unchanged, and "sqlstatement" only forces
      ' the type.
      Select Case temp.ToLower(System.Globalization.CultureInfo.InvariantCulture)
        Case "like text*"
          m_LocalOperator = FilterOperator.likebegin
          m_LocalOperatorComplement = False
        Case "like *text"
          m_LocalOperator = FilterOperator.likeend
          m_LocalOperatorComplement = False
        Case "like *text*"
          m_LocalOperator = FilterOperator.likemid
          m_LocalOperatorComplement = False
        Case "not like text*"
          m_LocalOperator = FilterOperator.likebegin
          m_LocalOperatorComplement = True
        Case "not like *text"
          m_LocalOperator = FilterOperator.likeend
          m_LocalOperatorComplement = True
        Case "not like *text*"
          m_LocalOperator = FilterOperator.likemid
          m_LocalOperatorComplement = True
        Case "="
          m_LocalOperator = FilterOperator.equal
          m_LocalOperatorComplement = False
        Case "<>"
          m_LocalOperator = FilterOperator.equal
          m_LocalOperatorComplement = True
        Case ">"
          m_LocalOperator = FilterOperator.bigger
          m_LocalOperatorComplement = False
        Case ">="
          m_LocalOperator = FilterOperator.biggerequal
          m_LocalOperatorComplement = False
        Case "<"
          m_LocalOperator = FilterOperator.smaller
          m_LocalOperatorComplement = False
        Case "=<"
          m_LocalOperator = FilterOperator.smallerequal
          m_LocalOperatorComplement = False
        Case "sqlstatement"
          m_Type = FilterType.SQLStatement
      End Select
    Else
      'Version >= 13
      m_GUID = reader.ReadString   '16
      ' Version 13 has no type byte, so m_Type keeps its current value.
      If Version > 13 Then m_Type = CType(reader.ReadByte, FilterType)   '13
      m_Field = reader.ReadString  '0
      m_Format = reader.ReadString  '12
      m_Translation = reader.ReadString  '11
      m_LocalOperator = CType(reader.ReadByte, FilterOperator)   '0
      BrowseGUID = reader.ReadString   '1 -> BusObj
      m_Statement = reader.ReadString  '10
      m_Top = reader.ReadInt32()   '2
      m_LeftDivider = reader.ReadDouble  '3
      m_WidthDivider = reader.ReadDouble  '4
      m_Control.CaptionWidth = reader.ReadInt32  '5
      ' Versions 13 and 14 store one hundred strings that are skipped; from 15 the caption key
      ' sits here instead.
      If Version < 15 Then
        Dim tmp(99) As String

        For IntTmp = 0 To 99
          tmp(IntTmp) = reader.ReadString
        Next

      Else
        m_CaptionKey = reader.ReadString  '14
      End If

    End If

    ' Older streams carry no datatype and leave m_Datatype as it was.
    If Version > 15 Then
      m_Datatype = CType(reader.ReadInt32, FilterDatatypes)  '17
      If m_Datatype = FilterDatatypes.Empty Then
        ' SQL and field filters saved without a datatype fall back
        ' to Text, while switch filters stay Empty.
        If m_Type = FilterType.SQLStatement OrElse m_Type = FilterType.Field Then
          m_Datatype = FilterDatatypes.Text
        End If

      End If
    End If
    ' X is set to 0; horizontal placement comes later through Left or ResizePosition.
    m_Control.Position = New Point(0, m_Top)


    SetProp()

  End Sub

  ''' <summary>
  ''' Replaces m_Prop on each call, so a previous value is not carried over; WithEvents moves the
  ''' Changed handler to the new property. An explicit datatype wins, then, without a browse target,
  ''' the switch or header type, and otherwise an ID property bound to the browse target.
  ''' </summary>
  Public Sub SetProp()

    If Not Datatype = FilterDatatypes.Empty Then
      Select Case Datatype
        Case FilterDatatypes.Date
          m_Prop = New BusinessProperty("Filter", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, m_BItem, Nothing, PropertyInfo.ContentType.ctNormal)
        Case FilterDatatypes.DateTime
          m_Prop = New BusinessProperty("Filter", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, m_BItem, Nothing, PropertyInfo.ContentType.ctNormal)
          ' Differs from Date only in the display format of the control.
          m_Control.ValueFormat = "General Date"
        Case FilterDatatypes.Number
          m_Prop = New BusinessProperty("Filter", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, m_BItem, Nothing, PropertyInfo.ContentType.ctNormal)
          ' Allows null so a number filter can be left empty.
          m_Prop.m_Info.m_AllowNull = True
        Case FilterDatatypes.Text
          m_Prop = New BusinessProperty("Filter", BusinessProperty.BusinessPropertyDataTypeEnum.tString, m_BItem, Nothing, PropertyInfo.ContentType.ctNormal)
        Case FilterDatatypes.Tristate
          m_Prop = New BusinessProperty("Filter", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, m_BItem, Nothing, PropertyInfo.ContentType.ctTriState)
          ' Tristate starts undetermined rather than False.
          m_Prop.Value = Nothing
      End Select

    ElseIf BrowseGUID = "" Then
      If m_Type = FilterType.SwitchFalse OrElse m_Type = FilterType.SwitchTrue Then
        m_Prop = New BusinessProperty("Filter", BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean, m_BItem, Nothing, PropertyInfo.ContentType.ctNormal)
        ' A SwitchFalse filter starts checked, so HasValue is False until it is unchecked.
        If m_Type = FilterType.SwitchFalse Then m_Prop.Value = True
      Else

        Dim Datatype As BusinessProperty.BusinessPropertyDataTypeEnum = BusinessProperty.BusinessPropertyDataTypeEnum.tString
        Dim ContentType As PropertyInfo.ContentType = PropertyInfo.ContentType.ctNormal

        ' Without a header the input stays a plain string.
        If Not m_Header Is Nothing Then
          Select Case m_Header.m_DataType
            Case BW2Global.DataTypeEnum.tBoolean
              Datatype = BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
              ContentType = PropertyInfo.ContentType.ctTriState
            Case BW2Global.DataTypeEnum.tDate
              Datatype = BusinessProperty.BusinessPropertyDataTypeEnum.tDate
            Case BW2Global.DataTypeEnum.tUniqueID
              Datatype = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
          End Select
        End If

        m_Prop = New BusinessProperty("Filter", Datatype, m_BItem, Nothing, ContentType)

        If Not m_Header Is Nothing AndAlso m_Header.m_DataType = BW2Global.DataTypeEnum.tBoolean Then
          m_Prop.Value = Nothing
        End If
      End If
    Else
      m_Prop = New BusinessProperty("Filter", BusinessProperty.BusinessPropertyDataTypeEnum.tID, m_BItem, Nothing, PropertyInfo.ContentType.ctNormal)
      m_Prop.BrowseGUID = BrowseGUID
    End If
    m_Control.SetProperty(m_Prop)
  End Sub
  ''' <summary>
  ''' Forwards value changes of whichever property SetProp created last.
  ''' </summary>
  Private Sub m_Prop_Changed(ByVal sender As BusinessProperty, ByVal OldValue As Object) Handles m_Prop.Changed

    RaiseEvent PropertyChanged(sender, OldValue)
  End Sub

#End Region

#Region "Properties"

  Public ReadOnly Property Header() As TGHeaders.TGHeader
    Get
      Return m_Header
    End Get
  End Property

  ''' <summary>
  ''' Keeps only the text between the first "(" and the first ")", e.g. "SUM(Amount)" gives InStr
  ''' positions 4 and 11 and Substring(4, 6) returns "Amount".
  ''' </summary>
  Public Property Field() As String
    Get
      Return m_Field
    End Get
    Set(ByVal Value As String)
      'If header is a sqlstatement we extract the columnname from braces
      Dim IndStartBracs As Integer = InStr(Value, "(")
      Dim IndEndBracs As Integer = InStr(Value, ")")
      If IndStartBracs > 0 AndAlso IndEndBracs > IndStartBracs Then
        Value = Value.Substring(IndStartBracs, IndEndBracs - IndStartBracs - 1)
      End If
      m_Field = Value
    End Set
  End Property

  Public Property Translation() As String
    Get
      Return m_Translation
    End Get
    Set(ByVal Value As String)
      m_Translation = Value
    End Set
  End Property

  Public Property Format() As String
    Get
      Return m_Format
    End Get
    Set(ByVal Value As String)
      m_Format = Value
    End Set
  End Property

  Public ReadOnly Property BrowseInfo() As IBrowseable
    Get
      Return m_BrowseInfo
    End Get
  End Property
  ''' <summary>
  ''' The setter checks object group infos before object infos; an unknown GUID clears the target.
  ''' Only a non-empty value rebuilds the property, an empty one just clears the target.
  ''' </summary>
  Public Property BrowseGUID() As String
    Get
      If m_BrowseInfo Is Nothing Then Return ""
      Return m_BrowseInfo.GUID
    End Get
    Set(ByVal Value As String)
      If Value = "" Then
        m_BrowseInfo = Nothing
        Return
      End If
      If m_BItem.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(Value) Then
        m_BrowseInfo = m_BItem.Portal.ConfigurationInfo.BusinessObjectGroupInfos(Value)
      ElseIf m_BItem.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(Value) Then
        m_BrowseInfo = m_BItem.Portal.ConfigurationInfo.BusinessObjectInfos(Value)
      Else
        m_BrowseInfo = Nothing
      End If
      SetProp()
    End Set
  End Property

  ''' <summary>
  ''' An empty value stores resolved caption text, either the default caption or one built from the
  ''' field, instead of a key, then refreshes the shown caption.
  ''' </summary>
  Public Property CaptionKey() As String
    Get
      Return m_CaptionKey
    End Get
    Set(ByVal Value As String)
      If m_CaptionKey = Value Then Return
      If Value.Trim = "" AndAlso m_Field.Trim = "" Then
        m_CaptionKey = m_BItem.GetCaptionByKey(m_DefaultFilterCaptionKey)
      ElseIf Value.Trim = "" AndAlso m_Field.Trim <> "" Then
        m_CaptionKey = m_BItem.GetCaptionByKey("", m_Field, m_Translation, m_Format)
      Else
        m_CaptionKey = Value
      End If
      SetCaption()

    End Set
  End Property
  Public Property [Operator]() As FilterOperator
    Get
      Return m_LocalOperator
    End Get
    Set(ByVal Value As FilterOperator)
      m_LocalOperator = Value
    End Set
  End Property
  Public Property OperatorComplement() As Boolean
    Get
      Return m_LocalOperatorComplement
    End Get
    Set(ByVal Value As Boolean)
      m_LocalOperatorComplement = Value
    End Set
  End Property
  Public Property Statement() As String
    Get
      Return m_Statement
    End Get
    Set(ByVal Value As String)
      m_Statement = Value
    End Set
  End Property

  Public Property Type() As FilterType
    Get
      Return m_Type
    End Get
    Set(ByVal Value As FilterType)
      ' Switch types clear the datatype, and other types get Text when none was set, before the
      ' property is rebuilt.
      If m_Type = Value Then Return
      m_Type = Value
      If m_Type = FilterType.SwitchFalse OrElse m_Type = FilterType.SwitchTrue Then
        m_Datatype = FilterDatatypes.Empty
      ElseIf m_Datatype = FilterDatatypes.Empty Then
        m_Datatype = FilterDatatypes.Text
      End If
      SetProp()
    End Set
  End Property
  Public Property Datatype() As FilterDatatypes
    Get
      Return m_Datatype
    End Get
    Set(ByVal Value As FilterDatatypes)
      If m_Datatype = Value Then Return
      m_Datatype = Value
      SetProp()
    End Set
  End Property

  ''' <summary>
  ''' The header's value format is applied only when the header is already set at the time the
  ''' control is assigned.
  ''' </summary>
  Public Property Control() As InputControl
    Get
      Return m_Control
    End Get
    Set(ByVal Value As InputControl)

      m_Control = Value
      If Not m_Control Is Nothing AndAlso Not m_Header Is Nothing Then
        m_Control.ValueFormat = m_Header.ValueFormat(False)
        m_Control.DefaultDateFormat = ""
      End If
    End Set
  End Property

  Public ReadOnly Property Prop() As BusinessProperty
    Get
      Return m_Prop
    End Get
  End Property

  ''' <summary>
  ''' An SQL filter needs non-empty text, and for a date property also a date other than the
  ''' default; SwitchTrue is active when checked, SwitchFalse when unchecked, and a field filter
  ''' when its text is not empty.
  ''' </summary>
  Friend ReadOnly Property HasValue() As Boolean
    Get
      Select Case m_Type
        Case FilterType.SQLStatement
          Dim bolTmp As Boolean = CStr(m_Prop.Value) <> ""
          If bolTmp AndAlso m_Prop.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tDate Then
            bolTmp = CDate(m_Prop.Value) <> Nothing
          End If
          Return bolTmp
        Case FilterType.SwitchTrue
          Return CBool(m_Prop.Value)
        Case FilterType.SwitchFalse
          Return Not CBool(m_Prop.Value)
        Case FilterType.Field
          Return CStr(m_Prop.Value) <> ""
      End Select
    End Get
  End Property
  ''' <summary>
  ''' The default property; the getter scales the stored fraction by the grid width, and the setter
  ''' stores Value divided by GridWidth, which must be nonzero, and moves the control.
  ''' </summary>
  Default Public Property Left(ByVal GridWidth As Integer) As Integer
    Get
      Return CInt(GridWidth * m_LeftDivider)
    End Get
    Set(ByVal Value As Integer)
      m_LeftDivider = Value / GridWidth
      m_Control.Position = New Point(Value, m_Control.Position.Y)
    End Set
  End Property
  ''' <summary>
  ''' Works like Left but for the control's width, keeping its height.
  ''' </summary>
  Public Property Width(ByVal GridWidth As Integer) As Integer
    Get
      Return CInt(GridWidth * m_WidthDivider)
    End Get
    Set(ByVal Value As Integer)
      m_WidthDivider = Value / GridWidth
      m_Control.Size = New Size(Value, m_Control.Size.Height)
    End Set
  End Property

#End Region

End Class
End Namespace
