Option Explicit On
Option Strict On

Imports System.Xml

Namespace Tools
''' <summary>
''' A ListItem encapsulates the informations for an item displayed in a listbox. A listitem has the following properties:
''' <list type="bullet">
''' <item>Key: Unique, numeric Key identifying the Listitem</item>
''' <item>Current Caption: Caption to be displayed for the item in the current language</item>
''' <item>Enabled: Is te displayed item enabled ?</item>
''' <item>Selected: Is the item selected ?</item>
''' <item>Tag: Can contain object for free purpose</item>
''' <item>Selectable: is this listitem selectable ?</item>
''' </list>
''' </summary>
''' <remarks></remarks>
Public Class ListItem
  Implements IComparable

#Region "Variables"
  ''' <summary>
  ''' CompareTo reads RespectSelection and m_SortByKey through this reference, so an item built with
  ''' Nothing here throws when sorted.
  ''' </summary>
  Friend m_ListItems As ListItems
  Friend m_Key As Object
  Friend m_CurrentCaption As String
  Friend m_Selected As Boolean
  Friend m_Selectable As Boolean = True
  Friend m_Enabled As Boolean = True
  Friend m_PictureID As String
  Friend m_Separator As Boolean = False
  Private m_Comment As String
  Private m_Tag As Object
#End Region

#Region "Events"

  ''' <summary>
  ''' Event that occurs when the selected state of the ListItem changes
  ''' </summary>
  ''' <param name="sender">ListItem</param>
  ''' <remarks></remarks>
  Friend Event SelectedChanged(ByVal sender As ListItem)

#End Region

#Region "Constructor"

  ''' <summary>
  ''' Creates a new ListItem
  ''' </summary>
  ''' <param name="Key">Key of the ListItem identifying it</param>
  ''' <param name="CurrentCaption">The Caption of the item in the current language</param>
  ''' <param name="ListItems">The listitems instance this item will be added to</param>
  ''' <remarks>This constructor should not be called directly. Use the <see cref="ListItems.Add(Object, String, Object)">ListItems.Add</see> function instead</remarks>
  Public Sub New(ByVal Key As Object, ByVal CurrentCaption As String, ByVal ListItems As ListItems)
    MyBase.New()

    m_ListItems = ListItems

    ' Enum and Integer keys are widened to Long so keys of different integral types compare and
    ' export alike. Key must not be Nothing, since GetType is called on it.
    If Key.GetType().IsEnum Then
      Key = CLng(Key)
    End If
    If TypeOf (Key) Is Integer Then
      Key = CLng(Key)
    End If

    m_Key = Key

    m_CurrentCaption = CurrentCaption

  End Sub

  ''' <summary>
  ''' Creates a new ListItem
  ''' </summary>
  ''' <param name="Key">Key of the ListItem identifying it</param>
  ''' <param name="CurrentCaption">The Caption of the item in the current language</param>
  ''' <param name="PictureID">The ID of the picture representing this item.</param>
  ''' <param name="ListItems">The listitems instance this item will be added to.</param>
  ''' <remarks>This constructor should not be called directly. Use the <see cref="ListItems.Add(Object, String, Object)">ListItems.Add</see> function instead</remarks>
  Public Sub New(ByVal Key As Object, ByVal CurrentCaption As String, ByVal PictureID As String, ByVal ListItems As ListItems)
    MyBase.New()

    m_ListItems = ListItems

    ' Same key normalisation as the other constructor; keep both in step.
    If Key.GetType().IsEnum Then
      Key = CLng(Key)
    End If
    If TypeOf (Key) Is Integer Then
      Key = CLng(Key)
    End If

    m_Key = Key

    m_CurrentCaption = CurrentCaption

    m_PictureID = PictureID

  End Sub

  ''' <summary>
  ''' Compares two ListItems
  ''' </summary>
  ''' <param name="Obj">Another object (ListItem) which will be compared to the current ListItem.</param>
  ''' <remarks>Returns 0 if the ListItem is equal, 1 if the current instance is greater as the given instance, and -1 if the current ListItem is smaller as the given Item.</remarks>
  ''' <exception cref="ArgumentException">Raises a ArgumentException when the two objects can not be compared.</exception>
  Public Function CompareTo(Obj As Object) As Integer Implements IComparable.CompareTo
    If TypeOf Obj Is ListItem Then
      ' With RespectSelection, selected items sort before unselected ones; when both have the same
      ' state, key or caption decides.
      If m_ListItems.RespectSelection Then
        'compare selection
        If Me.Selected = True AndAlso CType(Obj, ListItem).Selected = False Then
          Return -1
        ElseIf Me.Selected = False AndAlso CType(Obj, ListItem).Selected = True Then
          Return 1
        End If
      End If

      If m_ListItems.m_SortByKey Then
        'compare key
        If IsNumeric(m_Key) Then
          Return Decimal.Compare(CType(Me.m_Key, Decimal), CType(CType(Obj, ListItem).Key, Decimal))
        Else
          ' String.Compare without options is culture-sensitive and case-sensitive.
          Return String.Compare(CType(Me.m_Key, String), CType(CType(Obj, ListItem).Key, String))
        End If
      Else
        'compare current caption
        Return String.Compare(Me.m_CurrentCaption, CType(Obj, ListItem).CurrentCaption)
      End If
    Else
      Throw New ArgumentException("type of object is not listitem !")
    End If
  End Function

  ''' <summary>
  ''' Compares the current instance with another object
  ''' </summary>
  ''' <param name="obj">Another object (ListItem) which will be compared to the current ListItem.</param>
  ''' <remarks>Returns True if CompareTo returns 0.</remarks>
  ''' <exception cref="ArgumentException">Raises a ArgumentException when the two objects can not be compared.</exception>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    ' Equality follows the sort mode, so two items with the same caption (or key) are equal, and a
    ' non-ListItem argument throws ArgumentException rather than returning False.
    Return CompareTo(obj) = 0
  End Function


#End Region

#Region "Properties"

  ''' <summary>
  ''' Gets the Key of the ListItem instance
  ''' </summary>
  ''' <value>Key object.</value>
  ''' <remarks></remarks>
  Public ReadOnly Property Key() As Object
    Get
      Return m_Key
    End Get
  End Property

  ''' <summary>
  ''' Gets the Caption of the ListItem in the current language
  ''' </summary>
  ''' <value>Caption string.</value>
  ''' <remarks></remarks>
  Public ReadOnly Property CurrentCaption() As String
    Get
      Return m_CurrentCaption
    End Get
  End Property

  Public Property Comment() As String
    Get
      Return m_Comment
    End Get
    Set(value As String)
      m_Comment = value
    End Set
  End Property

  ''' <summary>
  ''' Gets the ID of the picture represented by this item
  ''' </summary>
  ''' <value>ID of the picture, if any.</value>
  ''' <remarks></remarks>
  Public ReadOnly Property PictureID() As String
    Get
      Return m_PictureID
    End Get
  End Property

  ''' <summary>
  ''' Gets or Sets a value indicating if the ListItem is enabled or not
  ''' </summary>
  ''' <value>Boolean value.</value>
  ''' <remarks></remarks>
  Public Property Enabled() As Boolean
    Get
      ' A separator always reports disabled, whatever m_Enabled holds.
      Return m_Enabled AndAlso Not m_Separator
    End Get
    Set(ByVal Value As Boolean)
      If m_Enabled <> Value Then
        m_Enabled = Value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets a value indicating if the ListItem is selected or not
  ''' </summary>
  ''' <value>Boolean value.</value>
  ''' <remarks></remarks>
  Public Property Selected() As Boolean
    Get
      ' A non-selectable item reads as unselected, but m_Selected keeps its value and shows again
      ' if it becomes selectable.
      If m_Selectable Then
        Return m_Selected
      Else
        Return False
      End If
    End Get
    Set(ByVal Value As Boolean)
      ' Writes to non-selectable or disabled items are ignored; SelectedChanged fires only on a
      ' real change. The check uses m_Enabled, not Enabled, so the separator flag does not block
      ' it.
      If m_Selectable AndAlso m_Enabled Then
        If m_Selected <> Value Then
          m_Selected = Value
          RaiseEvent SelectedChanged(Me)
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets a value indicating if the ListItem is selectable
  ''' </summary>
  ''' <value>Boolean value.</value>
  ''' <remarks></remarks>
  Public Property Selectable() As Boolean
    Get
      ' A disabled item reports not selectable, though m_Selectable is kept.
      Return m_Selectable AndAlso m_Enabled
    End Get
    Set(ByVal Value As Boolean)
      m_Selectable = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets or Sets a Tag with the ListItem
  ''' </summary>
  ''' <value>Object that is stored with the ListItem</value>
  ''' <remarks></remarks>
  Public Property Tag() As Object
    Get
      Return m_Tag
    End Get
    Set(ByVal Value As Object)
      m_Tag = Value
    End Set
  End Property

  ''' <summary>
  ''' Gets Or set weather item is a separator between regions of items.
  ''' </summary>
  ''' <value>True or False</value>
  ''' <remarks></remarks>
  Public Property Separator() As Boolean
    Get
      Return m_Separator
    End Get
    Set(ByVal Value As Boolean)
      If m_Separator <> Value Then
        m_Separator = Value
      End If
    End Set
  End Property


  ''' <summary>
  ''' Only the Layout context type writes anything; a Nothing context or any other type produces no
  ''' output.
  ''' </summary>
  Public Overridable Sub ExportLayout(ByVal tw As XmlTextWriter, ByVal Context As BusinessObjects.ExportContext)
    If Context IsNot Nothing Then
      Select Case Context.Type
        Case BusinessObjects.ExportContext.ExportType.Web
          tw.WriteStartElement("ListItem")
          ' Option and Type are written as fixed values for every item; Key must be convertible by
          ' CStr.
          tw.WriteAttributeString("Key", CStr(Key))
          tw.WriteAttributeString("Option", "3")
          tw.WriteAttributeString("Type", "0")
          tw.WriteAttributeString("CaptionKey", m_CurrentCaption)
          ' In VB a Nothing string equals "", so items without a picture get no Image attribute.
          If PictureID <> "" Then tw.WriteAttributeString("Image", PictureID)
          tw.WriteEndElement()
      End Select
    End If
  End Sub
#End Region

End Class

End Namespace
