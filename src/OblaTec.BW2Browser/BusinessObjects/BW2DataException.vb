' Builds the validation exceptions raised for a single business property. The base class records
' the property, an optional control, an optional inner exception and an optional message, and it
' looks up the property's customized caption once, at construction. Message is built on demand
' from DisplayText, which prefers the explicit message, then the inner exception's message, then
' the type string. The out-of-range subclass gets its explicit message from a shared helper that
' runs before the base constructor. That helper chooses a caption key by which bounds are given
' and fills its placeholders through the item's ReplaceSQL.
Imports OblaTec.BW2Browser.Forms

Namespace BusinessObjects
  Public Class BW2DataException : Inherits Exception

    Private m_Property As BusinessProperty
    Private m_Control As Control
    Private m_type As String = ""
    Private m_msg As String = ""
    Private m_pn As String = ""
    Private m_Caption As String = ""

    Public Sub New(ByVal type As String, ByVal Prop As BusinessProperty, Optional ByVal Control As Control = Nothing, Optional ByVal base As Exception = Nothing, Optional ByVal message As String = "")
      MyBase.New(type & " for " & Prop.Name, base)
      m_Property = Prop
      m_Control = Control
      m_msg = message
      m_type = type
      If m_Property IsNot Nothing Then
        m_pn = m_Property.Name
      End If
 
      ' The caption is fetched with the property name as key, so Message shows the customized
      ' caption rather than the raw name; this needs Prop and its BusinessItem to be set.
      m_Caption = m_Property.BusinessItem.GetCustomizedCaptionByKey(m_pn)
    End Sub

    Public Overrides ReadOnly Property Message() As String
      Get
        If m_Property Is Nothing Then Return DisplayText
        Return DisplayText & ": " & m_Caption
      End Get
    End Property

    Public ReadOnly Property DisplayText() As String
      Get
        ' Under VB string comparison a Nothing message equals "", so an out-of-range exception
        ' whose helper returned Nothing falls through to the inner exception's message or to the
        ' type.
        If m_msg <> "" Then Return m_msg
        If InnerException Is Nothing Then Return Me.Type
        Return InnerException.Message
      End Get
    End Property

    Public ReadOnly Property Type() As String
      Get
        Return m_type
      End Get
    End Property

    Public ReadOnly Property [Property]() As BusinessProperty
      Get
        Return m_Property
      End Get
    End Property

    Public ReadOnly Property PropertyName() As String
      Get
        Return m_pn
      End Get
    End Property

    Public ReadOnly Property Control() As Control
      Get
        Return m_Control
      End Get
    End Property

    Public ReadOnly Property ControlCaption() As String
      Get
        If m_Control Is Nothing Then Return m_Property.Name
        ' Both casts need the control to implement ICaptionControl; a caption width of zero yields
        ' an empty caption instead of the current one.
        If CType(m_Control, ICaptionControl).CaptionWidth = 0 Then Return ""
        Return CType(m_Control, ICaptionControl).CurrentCaption
      End Get
    End Property

    Public Overridable ReadOnly Property Title() As String
      Get
        Return "Prime"
      End Get
    End Property
    Public Overridable ReadOnly Property IsExclamation As Boolean
      Get
        Return False
      End Get
    End Property
  End Class


  Public Class BW2DataMissingException : Inherits BW2DataException
    Public Sub New(ByVal Prop As BusinessProperty, Optional ByVal Control As Control = Nothing, Optional ByVal base As Exception = Nothing)
      MyBase.New("DataMissing", Prop, Control, base)
    End Sub
    Public Overrides ReadOnly Property Title() As String
      Get
        Return "RequiresValue"
      End Get
    End Property


  End Class

  Public Class BW2InvalidDataException : Inherits BW2DataException
    Public Sub New(ByVal Prop As BusinessProperty, Optional ByVal Control As Control = Nothing, Optional ByVal base As Exception = Nothing, Optional ByVal message As String = "")
      MyBase.New("InvalidData", Prop, Control, base, message)
    End Sub

  End Class

  Public Class BW2DataOutOfRangeException : Inherits BW2DataException
    Private m_range As String = ""
    Public Sub New(ByVal Prop As BusinessProperty, ByVal minRangeValue As String, ByVal maxRangeValue As String, Optional ByVal Control As Control = Nothing, Optional ByVal base As Exception = Nothing)
      ' GetMessageText is Shared because it runs inside the MyBase.New argument list, before any
      ' instance state exists.
      MyBase.new("BW2InvalidDataRange", Prop, Control, base, GetMessageText(Prop, "", minRangeValue, maxRangeValue, Control))
      m_range = minRangeValue & " - " & maxRangeValue
    End Sub
    Public Sub New(ByVal Prop As BusinessProperty, ByVal validRangeValue As String, Optional ByVal Control As Control = Nothing, Optional ByVal base As Exception = Nothing)
      MyBase.new("BW2InvalidDataRange", Prop, Control, base, GetMessageText(Prop, validRangeValue, "", "", Control))
      m_range = validRangeValue
    End Sub
    ''' <summary>
    ''' Picks the caption key from which bounds are non-empty, and min plus max takes precedence:
    ''' min "1" with max "10" gives InvalidDataRangeMinMax, and min "1" alone gives
    ''' InvalidDataRangeMin. When all three are empty it returns Nothing without any lookup.
    ''' </summary>
    Private Shared Function GetMessageText(ByVal Prop As BusinessProperty, ByVal rangeValue As String, ByVal minRangeValue As String, ByVal maxRangeValue As String, Optional ByVal Control As Control = Nothing) As String
      Dim key As String
      If minRangeValue <> "" AndAlso maxRangeValue <> "" Then
        key = "InvalidDataRangeMinMax"
      ElseIf minRangeValue <> "" Then
        key = "InvalidDataRangeMin"
      ElseIf maxRangeValue <> "" Then
        key = "InvalidDataRangeMax"
      ElseIf rangeValue <> "" Then
        key = "InvalidDataRange"
      Else
        Return Nothing
      End If
      Dim propCaption As String = Prop.Name
      ' With a control, its current caption (through IPropertyControl) names the field as the user
      ' sees it; without one, the property name is looked up as a caption key.
      If Control IsNot Nothing Then
        propCaption = CType(Control, IPropertyControl).CurrentCaption
      Else
        propCaption = Prop.BusinessItem.GetCaptionByKey(propCaption)
      End If

      ' Placeholder names match case-insensitively. The dictionary goes to ReplaceSQL as its
      ' first-place replacements, with SQL conformity off and with no exception for unresolved
      ' placeholders.
      Dim replacements As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
      replacements("PropertyName") = propCaption
      replacements("ValueRange") = rangeValue
      replacements("ValueRangeMin") = minRangeValue
      replacements("ValueRangeMax") = maxRangeValue
      Return Prop.BusinessItem.ReplaceSQL(Prop.BusinessItem.GetCaptionByKey(key), False, replacements, False)
    End Function
    Public Overrides ReadOnly Property Message() As String
      Get
        ' Appends the stored range: "1 - 10" from the two-bound constructor, or the single
        ' valid-range text as given.
        Return MyBase.Message & ", OutOfRange: " & m_range
      End Get
    End Property

  End Class

End Namespace
