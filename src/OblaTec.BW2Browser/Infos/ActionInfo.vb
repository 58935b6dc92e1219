' Represents one configured action on a business object definition, such as creating an item,
' calling a method, changing properties, sending a message or acting as a menu separator. State is
' kept in Friend m_ fields and exposed through properties that implement IUpdatableActionInfo,
' most of them with private setters. The Parameters string holds semicolon-separated key=value
' pairs that are parsed on demand to get the method name, the created object's GUID, captions and
' pictures. For method actions, GetMethod finds the target by reflection and RefreshAttributes
' caches its CallableAction attributes once. WriteToStream and ReadFromStream must read and write
' the same fields in the same order, and ExportActionInfo writes the same data as XML.
Imports System.Reflection
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports System.Xml
Imports System.Globalization
Imports System.Configuration.Internal

Namespace Infos

  ''' <summary>
  ''' Defines an action which should be performed on an item
  ''' </summary>
  ''' <remarks></remarks>
  Public Class ActionInfo
    Implements IUpdatableActionInfo

    ''' <summary>
    ''' Kind of action, written as one byte by WriteToStream and read back by ReadFromStream, so the
    ''' numeric values must stay stable; the kind decides which Parameters key applies and which
    ''' value table is streamed.
    ''' </summary>
    Public Enum ActionType As Byte

      CreateItem = 1

      Method = 2

      AddAttachment = 3

      PropertyChange = 4

      MenuStructure = 5

      PhoneCall = 6

      SendEmail = 7

      Separator = 8

      SendSms = 9

    End Enum

    ''' <summary>
    ''' Bit flags, so any combination fits in the single byte that is streamed; All is 1+2+4+8 = 15.
    ''' </summary>
    <Flags>
    Public Enum ControlActionAvailability As Byte

      SingleSelect = 1

      MultipleSelect = 2

      ContextMenu = 4

      Ribbon = 8

      All = SingleSelect Or MultipleSelect Or ContextMenu Or Ribbon

    End Enum

    ''' <summary>
    ''' Read by MaxChildrenCount: Inline gives Integer.MaxValue, SubStructure gives 0,
    ''' SubStructureOrInline3 gives 3, and SubStructureOrInline1 gives the default of 1.
    ''' </summary>
    Public Enum GroupStructureType As Byte
      Inline = 0
      SubStructure = 1
      SubStructureOrInline1 = 2
      SubStructureOrInline3 = 3
    End Enum

    Public Enum ActionShowInToolbar As Byte
      ''' <summary>
      ''' do not show the menu in the toolbar
      ''' </summary>
      ''' <remarks></remarks>
      No = 0

      ''' <summary>
      ''' show the menu in the toolbar without caption
      ''' </summary>
      ''' <remarks></remarks>
      Yes = 1
      ''' <summary>
      ''' show the menu in the toolbar with caption
      ''' </summary>
      ''' <remarks></remarks>
      YesWithCaption = 2
    End Enum

    ''' <summary>
    ''' Set only by the Friend constructor; the public constructor leaves it Nothing, so members
    ''' that read its BusinessSolutionGUID or ID need an instance built through the Friend
    ''' constructor.
    ''' </summary>
    Private ReadOnly businessObjectInfo As BusinessObjectInfo
    Private ReadOnly portal As Portal

    ''' <summary>
    ''' Stored with m_SQLRestriction and streamed as a byte; the XML export writes it by name.
    ''' </summary>
    Public Enum ActionRestrictionStyle As Byte

      Hide = 0

      Disable = 1

      None = 2

    End Enum

    Friend m_Type As ActionType

    Friend m_Key As String = ""

    Friend m_PictureID As String = ""

    ''' <summary>
    ''' Semicolon-separated key=value pairs, for example "Name=Approve" for a Method action or
    ''' "Guid=..." for a CreateItem action; the MethodName and CreateItemGuid setters replace the
    ''' whole string.
    ''' </summary>
    Friend m_Parameters As String = ""

    Friend m_CaptionKey As String = ""

    Friend m_ToolTipTextKey As String = ""

    Friend m_ActionTextKey As String = ""

    Friend m_ShowInToolbar As ActionShowInToolbar

    Friend m_Enabled As Boolean = True

    Friend m_RibbonProperties As String = ""

    Friend m_SQLRestriction As String = ""

    Friend m_RestrictionStyle As ActionRestrictionStyle = ActionRestrictionStyle.Hide

    Friend m_Level As Integer

    Friend m_Order As Integer

    ''' <summary>
    ''' Filled and streamed only when Type is CreateItem; ReadFromStream creates a new Table for it,
    ''' and no constructor does.
    ''' </summary>
    Friend m_tbDefaultValues As Table

    ''' <summary>
    ''' Filled and streamed only when Type is PropertyChange, in the same way as m_tbDefaultValues.
    ''' </summary>
    Friend m_tbPropertyValues As Table

    ''' <summary>
    ''' Holds the security roles table and the Active flag; it backs SecurityEnabled, SecurityRoles
    ''' and the Protected indexer, and it streams and exports itself.
    ''' </summary>
    Friend m_RoleProtector As RoleProtector

    Friend m_ControlActionStyle As ControlActionAvailability = ControlActionAvailability.SingleSelect

    Friend m_ItemOpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal

    ''' <summary>
    ''' With this default, MaxChildrenCount returns 3.
    ''' </summary>
    Friend m_GroupStructureType As GroupStructureType = GroupStructureType.SubStructureOrInline3

    Friend m_CustomString As String = ""

    Friend m_childActionsData As IReadOnlyCollection(Of ChildActionInfo)

    ''' <summary>
    ''' Takes the portal from the business object info, so both fields are set; both constructors
    ''' create the RoleProtector against that portal.
    ''' </summary>
    Friend Sub New(businessObjectInfo As BusinessObjectInfo)
      Me.businessObjectInfo = businessObjectInfo
      Me.portal = businessObjectInfo.Portal
      m_RoleProtector = New RoleProtector(Me.portal)
    End Sub

    ''' <summary>
    ''' Creates a new instance of the class
    ''' </summary>
    ''' <param name="portal"></param>
    ''' <remarks></remarks>
    Public Sub New(portal As Portal)
      Me.portal = portal
      m_RoleProtector = New RoleProtector(Me.portal)
    End Sub


    ''' <summary>
    ''' Maps the group structure to a child count limit. SubStructureOrInline1 matches no branch and
    ''' keeps the starting value of 1.
    ''' </summary>
    Public ReadOnly Property MaxChildrenCount As Integer
      Get
        Dim result As Integer = 1
        If Me.m_GroupStructureType = GroupStructureType.SubStructureOrInline3 Then
          result = 3
        ElseIf Me.m_GroupStructureType = GroupStructureType.SubStructure Then
          result = 0
        ElseIf Me.m_GroupStructureType = CByte(0) Then
          result = Integer.MaxValue
        End If
        Return result
      End Get
    End Property


    ''' <summary>
    ''' This value can be used to force the open style of item dialogs.
    ''' In case of <see cref="ActionType.PropertyChange"/> this value is always considered to be <see cref="BusinessItem.OpenStyle.OpenForWrite"/>, independent of the value set in this property.
    ''' </summary>
    Public ReadOnly Property OpenStyle As BusinessItem.OpenStyle
      Get
        If Me.Type = ActionType.PropertyChange Then
          Return BusinessItem.OpenStyle.OpenForWrite
        Else
          Return Me.m_ItemOpenStyle
        End If
      End Get
    End Property


    ''' <summary>
    ''' The setter is private, so code outside the class changes the type only through m_Type, for
    ''' example in ReadFromStream.
    ''' </summary>
    Public Property Type As ActionType Implements IUpdatableActionInfo.Type
      Get
        Return m_Type
      End Get
      Private Set(value As ActionType)
        m_Type = value
      End Set
    End Property

    Public Property Key As String Implements IUpdatableActionInfo.Key
      Get
        Return m_Key
      End Get
      Private Set(value As String)
        m_Key = value
      End Set
    End Property


    Public Property Level As Integer Implements IUpdatableActionInfo.Level
      Get
        Return m_Level
      End Get
      Private Set(value As Integer)
        m_Level = value
      End Set
    End Property

    ''' <summary>
    ''' displays the order of all the child items that are used in New Submenus
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Order As Integer Implements IUpdatableActionInfo.Order

      Get
        Return m_Order
      End Get

    End Property

    ''' <summary>
    ''' Nothing means the attributes have not been resolved yet; an empty array means they were
    ''' resolved and none were found. RefreshAttributes sets this array together with
    ''' m_callableActionAttribute and m_redirectAttribute.
    ''' </summary>
    Private m_attributes As Attribute() = Nothing
    ''' <summary>
    ''' The raw attributes of the method. This collection does not contain attributes derived from invocation control.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Attributes As Attribute()
      Get
        RefreshAttributes()
        Return m_attributes
      End Get
    End Property

    Private m_callableActionAttribute As CallableAction = Nothing
    Public ReadOnly Property CallableActionAttribute As CallableAction
      Get
        RefreshAttributes()
        Return m_callableActionAttribute
      End Get
    End Property

    ''' <summary>
    ''' Returns None whenever the resolved method has no CallableAction attribute, and also for
    ''' actions that are not Method actions, because GetMethod returns Nothing for those.
    ''' </summary>
    Public ReadOnly Property CallableActionMode As CallableActionMode
      Get
        If Me.CallableActionAttribute IsNot Nothing Then
          Return Me.CallableActionAttribute.ActionMode
        End If
        Return CallableActionMode.None
      End Get
    End Property

    Private m_redirectAttribute As CallableActionRedirection = Nothing
    Public ReadOnly Property CallableActionRedirectionAttribute As CallableActionRedirection
      Get
        RefreshAttributes()
        Return m_redirectAttribute
      End Get
    End Property


    ''' <summary>
    ''' Runs its lookup only once per instance, because m_attributes is no longer Nothing after the
    ''' first call, even when the array is empty. Later changes to MethodName or Type therefore do
    ''' not refresh the cached attributes. When both attributes are present, CallableAction comes
    ''' first in the array and the redirection second.
    ''' </summary>
    Friend Sub RefreshAttributes()
      If m_attributes IsNot Nothing Then Exit Sub
      ' Nothing here means the action is not a Method action, has no name, or its method could not
      ' be found.
      Dim mi = GetMethod()
      If mi Is Nothing Then
        m_attributes = New Attribute(-1) {}
        Exit Sub
      End If
      m_callableActionAttribute = CType(Attribute.GetCustomAttribute(mi, GetType(CallableAction)), CallableAction)
      m_redirectAttribute = CType(Attribute.GetCustomAttribute(mi, GetType(CallableActionRedirection)), CallableActionRedirection)
      If m_callableActionAttribute Is Nothing Then
        If m_redirectAttribute Is Nothing Then
          m_attributes = New Attribute(-1) {}
          Exit Sub
        End If
        m_attributes = New Attribute() {m_redirectAttribute}
        Exit Sub
      End If
      If m_redirectAttribute Is Nothing Then
        m_attributes = New Attribute() {m_callableActionAttribute}
        Exit Sub
      End If
      m_attributes = New Attribute() {m_callableActionAttribute, m_redirectAttribute}
    End Sub

    ''' <summary>
    ''' displays false if the current user has read-write rights or no security rights at all.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public ReadOnly Property [Protected](item As IControlDataProvider, Optional dict As IDictionary = Nothing) As Boolean

      Get
        ' Any protection level other than ReadWrite counts as protected; item and dict are passed
        ' straight to RoleProtector.Protection.
        Return m_RoleProtector.Protection(item, dict) <> RoleProtector.ProtectionLevel.ReadWrite
      End Get

    End Property

    ''' <summary>
    ''' If present the ControlAction will trigger an Business Object method rather than creating a new one.
    ''' In this case, since aonly one parameter exists, the propertybag will be composed automatically
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MethodName As String Implements IUpdatableActionInfo.MethodName
      Get
        ' Throws InvalidOperationException for other action types. Returns "" when Parameters has
        ' no Name pair.
        AssertActionType(ActionType.Method)
        Return GetParameter("Name")
      End Get
      Set(value As String)
        AssertActionType(ActionType.Method)
        ' Overwrites all of m_Parameters, so any other pairs are lost; setting "Approve" stores
        ' "Name=Approve".
        Me.m_Parameters = String.Format("Name={0}", value)
      End Set
    End Property

    ''' <summary>
    ''' Same pattern as MethodName, restricted to CreateItem actions and using the Guid key.
    ''' </summary>
    Public Property CreateItemGuid As String Implements IUpdatableActionInfo.CreateItemGuid
      Get
        AssertActionType(ActionType.CreateItem)
        Return GetParameter("Guid")
      End Get
      Set(value As String)
        AssertActionType(ActionType.CreateItem)
        Me.m_Parameters = String.Format("Guid={0}", value)
      End Set
    End Property

    ''' <summary>
    ''' Guards the type-specific accessors. The message names the required type, not the actual one.
    ''' </summary>
    Private Sub AssertActionType(type As ActionType)
      If Me.Type <> type Then
        Throw New InvalidOperationException(String.Format("Operation is allowed only for actions of type {0}", type))
      End If
    End Sub

    ''' <summary>
    ''' Matches the key without regard to case and returns the trimmed value of the first match, or
    ''' "" when there is none. For "Name = Approve ; Guid=x" and key "name", the result is
    ''' "Approve". An entry whose value itself contains "=" splits into three parts and is skipped,
    ''' and an empty parameter string yields "".
    ''' </summary>
    Private Function GetParameter(Key As String) As String

      ' checks the key 

      Key = Key.ToLower(System.Globalization.CultureInfo.InvariantCulture)

      For Each sParam As String In Split(m_Parameters, ";")

        Dim Arr() As String = Split(sParam, "=")

        If Arr.Length = 2 Then

          Dim Func_Parameter As String = Arr(0).ToLower(System.Globalization.CultureInfo.InvariantCulture).Trim

          Dim Value As String = Arr(1).Trim

          If Func_Parameter = Key Then

            Return Value

          End If

        End If

      Next

      Return ""

    End Function

    ''' <summary>
    ''' Looks up the caption for the key in the portal's translation cache for the given solution.
    ''' If the cache reports NO_TRANSLATION_FOUND, the key itself is returned; a Nothing result
    ''' becomes "". An empty key skips the lookup.
    ''' </summary>
    Public Function GetCaptionByKey(Key As String, BusinessSolutionGUID As String) As String
      Dim sCaption As String = ""
      If Key <> "" Then
        sCaption = Me.portal.m_TranslationCache.GetFieldCurrentCaption(Key, BusinessSolutionGUID)
      End If
      If sCaption = TranslationCache.NO_TRANSLATION_FOUND Then
        sCaption = Key
      ElseIf sCaption Is Nothing Then
        sCaption = ""
      End If
      Return sCaption
    End Function


    ''' <summary>
    ''' Get the current caption key to be used according to the action's type
    ''' </summary>
    Public ReadOnly Property CurrentCaptionKey As String
      Get
        ' An explicit caption key always wins. Otherwise the key depends on the type, and for
        ' CreateItem the returned value is already translated text built from the target object's
        ' caption.
        If Not String.IsNullOrEmpty(m_CaptionKey) Then
          ' Take the caption key defined by the user, should be always the case for methods.
          Return m_CaptionKey
        End If

        ' There is no caption key defined by the user.
        ' If the action is of type create BO, we generate the caption key based on the businessobject
        ' Otherwise, take provided caption key.
        If m_Type = ActionType.CreateItem Then
          ' Any failure while resolving the created object is returned as the exception message,
          ' so the message appears in place of the caption.
          Try
            Dim guid As String = GetCreateGUID(m_Parameters)
            If portal.ConfigurationInfo.BusinessObjectInfos.Exists(guid) Then
              Dim createdObjectInfo As BusinessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos.Item(guid)
              ' The prefix is translated separately and joined with a space; if the prefix
              ' translates to "New" and the object caption is "Contact", the result is "New
              ' Contact". An empty prefix leaves just the object caption.
              Dim captionPrefix As String = GetCaptionByKey("ActionPrefix_Create", businessObjectInfo.BusinessSolutionGUID)
              Dim businessObjectCaption As String = createdObjectInfo.CurrentCaption
              If captionPrefix <> "" Then
                Return String.Concat(captionPrefix, " ", businessObjectCaption)
              Else
                Return businessObjectCaption
              End If
            Else
              ' Used when the GUID is empty or not a known business object, as a generic create
              ' caption.
              Return GetCaptionByKey("ActionPrefix_Structure_Create", businessObjectInfo.BusinessSolutionGUID)
            End If
          Catch ex As Exception
            Return ex.Message
          End Try
        ElseIf m_Type = ActionType.PhoneCall Then
          ' Returns the key, not the text; CurrentCaption translates it.
          Return "ActionPrefix_Structure_PhoneCall"
        ElseIf m_Type = ActionType.SendEmail Then
          Return "ActionPrefix_Structure_Email"
        ElseIf m_Type = ActionType.Method Then
          ' The method name itself serves as the caption key.
          Return GetParameter("name")
        Else
          Return m_CaptionKey
        End If
      End Get
    End Property

    ''' <summary>
    ''' Gets the current caption to be used according to the action's type
    ''' </summary>
    Public ReadOnly Property CurrentCaption As String
      Get
        ' Translates whatever CurrentCaptionKey returns. Text that is already a caption, as for
        ' CreateItem, passes through unchanged when the cache reports no translation for it.
        Return GetCaptionByKey(Me.CurrentCaptionKey, businessObjectInfo.BusinessSolutionGUID)
      End Get
    End Property

    ''' <summary>
    ''' Gets the current picture ID to be used according to the action's type
    ''' </summary>
    Public ReadOnly Property CurrentPictureID As String
      Get
        ' An explicit picture always wins. Otherwise only CreateItem actions get a picture,
        ' borrowed from the business object they create, and all other cases return "".
        If Not String.IsNullOrEmpty(Me.m_PictureID) Then
          ' Take the picture defined by the user, should be always the case for methods.
          Return Me.m_PictureID
        End If

        If m_Type <> ActionType.CreateItem Then Return String.Empty
        Dim sGuid As String = GetCreateGUID(m_Parameters)

        If sGuid = "" Then
          Return ""
        ElseIf portal.ConfigurationInfo.BusinessObjectInfos.Exists(sGuid) Then
          Dim BOI As BusinessObjectInfo
          ' The existence check comes first; the Try only keeps a failing indexer from escaping
          ' and turns it into "".
          Try
            BOI = portal.ConfigurationInfo.BusinessObjectInfos(sGuid)
          Catch
            BOI = Nothing ' This should not occur
          End Try
          If Not BOI Is Nothing Then
            Return BOI.m_PictureID
          Else
            Return ""
          End If
        Else
          Return ""
        End If
      End Get
    End Property

    ''' <summary>
    ''' Parses the given string in the same way as GetParameter but always looks for the "guid" key,
    ''' case-insensitively, and returns the first trimmed value, or "" if there is none.
    ''' </summary>
    Friend Function GetCreateGUID(Params As String) As String

      For Each sParam As String In Split(Params, ";")
        Dim Arr() As String = Split(sParam, "=")
        If Arr.Length = 2 Then
          Dim Func_Parameter As String = Arr(0).ToLower(System.Globalization.CultureInfo.InvariantCulture).Trim
          Dim Value As String = Arr(1).Trim
          If Func_Parameter.ToLower(System.Globalization.CultureInfo.InvariantCulture) = "guid" Then
            Return Value
          End If
        End If
      Next
      Return ""

    End Function

    ''' <summary>
    ''' The private setters in this block are reachable from outside only through
    ''' IUpdatableActionInfo, which is how configuration code fills an instance.
    ''' </summary>
    Public Property CaptionKey As String Implements IUpdatableActionInfo.CaptionKey
      Get
        Return m_CaptionKey
      End Get
      Private Set(value As String)
        m_CaptionKey = value
      End Set
    End Property


    ''' <summary>
    ''' contains the configuration information for the child actions
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ChildActionsData As IReadOnlyCollection(Of ChildActionInfo) Implements IUpdatableActionInfo.ChildActionsData
      Get
        Return m_childActionsData
      End Get
      Private Set(value As IReadOnlyCollection(Of ChildActionInfo))
        m_childActionsData = value
      End Set
    End Property

    ''' <summary>
    ''' Private, so the picture ID is read and written from outside only through
    ''' IUpdatableActionInfo; the public view of it is CurrentPictureID.
    ''' </summary>
    Private Property PictureID As String Implements IUpdatableActionInfo.PictureId
      Get
        Return m_PictureID
      End Get
      Set(value As String)
        m_PictureID = value
      End Set
    End Property

    Public Property ToolTipTextKey As String Implements IUpdatableActionInfo.ToolTipTextKey
      Get
        Return m_ToolTipTextKey
      End Get
      Private Set(value As String)
        m_ToolTipTextKey = value
      End Set
    End Property

    Public Property ActionTextKey As String Implements IUpdatableActionInfo.ActionTextKey
      Get
        Return m_ActionTextKey
      End Get
      Private Set(value As String)
        m_ActionTextKey = value
      End Set
    End Property


    Public Property ShowInToolbar As ActionShowInToolbar Implements IUpdatableActionInfo.ShowInToolbar
      Get
        Return Me.m_ShowInToolbar
      End Get
      Private Set(value As ActionShowInToolbar)
        Me.m_ShowInToolbar = value
      End Set
    End Property

    Public Property RibbonProperties As String Implements IUpdatableActionInfo.RibbonProperties
      Get
        Return m_RibbonProperties
      End Get
      Private Set(value As String)
        m_RibbonProperties = value
      End Set
    End Property


    ''' <summary>
    ''' Private and reachable only through IUpdatableActionInfo; it is streamed and exported with
    ''' the other fields.
    ''' </summary>
    Private Property SQLRestriction As String Implements IUpdatableActionInfo.SqlRestriction
      Get
        Return m_SQLRestriction
      End Get
      Set(value As String)
        m_SQLRestriction = value
      End Set
    End Property


    Private Property SQLRestrictionStyle As ActionRestrictionStyle Implements IUpdatableActionInfo.SqlRestrictionStyle
      Get
        Return m_RestrictionStyle
      End Get
      Set(value As ActionRestrictionStyle)
        m_RestrictionStyle = value
      End Set
    End Property

    ''' <summary>
    ''' Has no field of its own; it reads and writes the RoleProtector's Active flag.
    ''' </summary>
    Public Property SecurityEnabled As Boolean Implements IUpdatableActionInfo.SecurityEnabled
      Get
        Return Me.m_RoleProtector.Active
      End Get
      Private Set(value As Boolean)
        Me.m_RoleProtector.Active = value
      End Set
    End Property


    Public Property Enabled As Boolean Implements IUpdatableActionInfo.Enabled
      Get
        Return m_Enabled
      End Get
      Private Set(value As Boolean)
        m_Enabled = value
      End Set
    End Property


    Public Property ItemOpenStyle As BusinessItem.OpenStyle Implements IUpdatableActionInfo.ItemOpenStyle
      Get
        Return Me.m_ItemOpenStyle
      End Get
      Private Set(value As BusinessItem.OpenStyle)
        Me.m_ItemOpenStyle = value
      End Set
    End Property


    ''' <summary>
    ''' Private and reachable only through IUpdatableActionInfo.
    ''' </summary>
    Private Property ControlActionStyle As ControlActionAvailability Implements IUpdatableActionInfo.ControlActionAvailability
      Get
        Return Me.m_ControlActionStyle
      End Get
      Set(value As ControlActionAvailability)
        m_ControlActionStyle = value
      End Set
    End Property


    ''' <summary>
    ''' Private and reachable only through IUpdatableActionInfo; MaxChildrenCount is the public view
    ''' derived from it.
    ''' </summary>
    Private Property GroupStructure As GroupStructureType Implements IUpdatableActionInfo.GroupStructureType
      Get
        Return Me.m_GroupStructureType
      End Get
      Set(value As GroupStructureType)
        m_GroupStructureType = value
      End Set
    End Property


    ''' <summary>
    ''' contains the definition for parameters displayed for the command in the user interface
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Parameters As String Implements IUpdatableActionInfo.Parameters
      Get
        Return Me.m_Parameters
      End Get
    End Property

    Public Property CustomString As String Implements IUpdatableActionInfo.CustomString
      Get
        Return Me.m_CustomString
      End Get
      Private Set(value As String)
        Me.m_CustomString = value
      End Set
    End Property


    ''' <summary>
    ''' Streamed only for PropertyChange actions; for other types a value set here is not written by
    ''' WriteToStream.
    ''' </summary>
    Public Property ChangePropertyValues As Table Implements IUpdatableActionInfo.ChangePropertyValues
      Get
        Return Me.m_tbPropertyValues
      End Get
      Private Set(value As Table)
        Me.m_tbPropertyValues = value
      End Set
    End Property

    ''' <summary>
    ''' Streamed only for CreateItem actions.
    ''' </summary>
    Public Property DefaultValues As Table Implements IUpdatableActionInfo.DefaultValues
      Get
        Return Me.m_tbDefaultValues
      End Get
      Private Set(value As Table)
        Me.m_tbDefaultValues = value
      End Set
    End Property


    ''' <summary>
    ''' The table is stored inside the RoleProtector, so reading and writing go through GetTable and
    ''' SetTable.
    ''' </summary>
    Public Property SecurityRoles As Table Implements IUpdatableActionInfo.SecurityRoles
      Get
        Return Me.m_RoleProtector.GetTable
      End Get
      Private Set(value As Table)
        Me.m_RoleProtector.SetTable(value)
      End Set
    End Property

    ''' <summary>
    ''' Resolves the business item type from the business object's ID. It first looks for a
    ''' parameterless instance method matching the name case-insensitively, public or not. If none
    ''' is found, it looks for a static method that takes a single ActionCallerInfo. Any exception,
    ''' such as an ambiguous match or an unknown type, produces Nothing.
    ''' </summary>
    Public Function GetMethod() As MethodInfo
      If Me.Type <> ActionType.Method Then Return Nothing
      Dim methodName = Me.MethodName
      If String.IsNullOrEmpty(methodName) Then Return Nothing
      Try
        Dim type = Me.portal.Application.BusinessItems().GetObjectType(Me.businessObjectInfo.ID)
        ' Try to get instance method first
        Dim mi = type.GetMethod(methodName, BindingFlags.IgnoreCase Or BindingFlags.InvokeMethod Or BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.FlattenHierarchy, Nothing, System.Reflection.CallingConventions.HasThis, {}, Nothing)
        If mi Is Nothing Then
          ' If not found try to get a shared method
          mi = type.GetMethod(
                  methodName,
                  BindingFlags.IgnoreCase Or BindingFlags.InvokeMethod Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.FlattenHierarchy,
                  Nothing,
                  Reflection.CallingConventions.Any,
                  {GetType(ActionCallerInfo)},
                  Nothing)
        End If
        Return mi
      Catch
        Return Nothing
      End Try
    End Function

#Region "Import / Export stuff in the method info"


    ''' <summary>
    ''' Writes one ActionInfo element, or nothing when Context is Nothing. Optional keys are omitted
    ''' when they are empty, and enums are written by name.
    ''' </summary>
    Public Overridable Sub ExportActionInfo(tw As XmlTextWriter, Context As ExportContext)
      If Context Is Nothing Then Exit Sub

      tw.WriteStartElement("ActionInfo")
      tw.WriteAttributeString("Type", Me.m_Type.ToString)
      tw.WriteAttributeString("Key", Me.m_Key)
      If Me.m_PictureID <> "" Then
        tw.WriteAttributeString("PictureKey", Me.m_PictureID)
      End If
      If Me.m_CaptionKey <> "" Then
        tw.WriteAttributeString("CaptionKey", Me.m_CaptionKey)
      End If
      If Me.m_ToolTipTextKey <> "" Then
        tw.WriteAttributeString("ToolTipTextKey", Me.m_ToolTipTextKey)
      End If
      If Me.m_ActionTextKey <> "" Then
        tw.WriteAttributeString("ActionTextKey", Me.m_ActionTextKey)
      End If

      If Me.m_SQLRestriction <> "" Then
        tw.WriteAttributeString("SQLRestriction", Me.m_SQLRestriction)
      End If

      ' CreateItem exports only its GUID and Method exports only its name. Other types keep the
      ' raw string with ";" changed to "|", so "a=1;b=2" becomes "a=1|b=2".
      If Me.m_Parameters <> "" Then
        Select Case Me.m_Type
          Case ActionType.CreateItem
            tw.WriteAttributeString("GUID", Me.GetParameter("guid"))
          Case ActionType.Method
            tw.WriteAttributeString("Method", Me.GetParameter("name"))
          Case Else
            tw.WriteAttributeString("Parameters", Replace(Me.m_Parameters, ";", "|"))
        End Select
      End If

      tw.WriteAttributeString("ControlActionAvailability", Me.m_ControlActionStyle.ToString)
      tw.WriteAttributeString("GroupStructureType", Me.m_GroupStructureType.ToString)
      tw.WriteAttributeString("ItemOpenStyle", Me.m_ItemOpenStyle.ToString)
      tw.WriteAttributeString("RestrictionStyle", Me.m_RestrictionStyle.ToString)
      tw.WriteAttributeString("ShowInToolbar", Me.m_ShowInToolbar.ToString)
      tw.WriteAttributeString("RibbonProperties", m_RibbonProperties)
      ' Reading CallableActionMode runs the reflection lookup in RefreshAttributes; None (0) is
      ' not written.
      If CInt(Me.CallableActionMode) <> 0 Then
        tw.WriteAttributeString("CallableActionMode", CInt(Me.CallableActionMode).ToString)
      End If

      ' The RoleProtector writes its own content inside the still-open ActionInfo element.
      Me.m_RoleProtector.ExportLayout(tw, Context)

      ' When the context carries a "closeinfo" count N, the method closes N elements instead of
      ' one. For example, 2 closes ActionInfo and the element that encloses it.
      If Context.CustomData.ContainsKey("closeinfo") Then
        Dim ciCitem = CType(Context.CustomData.Item("closeinfo"), Integer)
        For i = 1 To ciCitem
          tw.WriteEndElement()
        Next

        Exit Sub
      End If
      tw.WriteEndElement()


    End Sub

#End Region

    ''' <summary>
    ''' Binary layout: type byte, seven strings, two style bytes, Level and Order as Int32, an
    ''' optional table block, the RoleProtector block, three enum bytes and two trailing strings.
    ''' Nothing strings are written as "" because BinaryWriter.Write(String) rejects Nothing.
    ''' ReadFromStream must follow exactly this order.
    ''' </summary>
    Friend Sub WriteToStream(bw As System.IO.BinaryWriter)

      bw.Write(CByte(m_Type))
      If m_Key Is Nothing Then
        bw.Write("")
      Else
        bw.Write(m_Key)
      End If
      If m_PictureID Is Nothing Then
        bw.Write("")
      Else
        bw.Write(m_PictureID)
      End If
      If m_Parameters Is Nothing Then
        bw.Write("")
      Else
        bw.Write(m_Parameters)
      End If
      If m_CaptionKey Is Nothing Then
        bw.Write("")
      Else
        bw.Write(m_CaptionKey)
      End If
      If m_ToolTipTextKey Is Nothing Then
        bw.Write("")
      Else
        bw.Write(m_ToolTipTextKey)
      End If
      If m_ActionTextKey Is Nothing Then
        bw.Write("")
      Else
        bw.Write(m_ActionTextKey)
      End If
      If m_SQLRestriction Is Nothing Then
        bw.Write("")
      Else
        bw.Write(m_SQLRestriction)
      End If
      bw.Write(CByte(m_RestrictionStyle))
      bw.Write(CByte(m_ShowInToolbar))
      bw.Write(m_Level)
      bw.Write(m_Order)

      ' Only the table that belongs to the type is written, as an Int32 length followed by the
      ' bytes; a length of 0 writes the prefix alone. The table must not be Nothing for these two
      ' types.
      If m_Type = ActionType.CreateItem Then

        Dim btData() As Byte = m_tbDefaultValues.GetBytes
        bw.Write(btData.Length)
        If btData.Length > 0 Then
          bw.Write(btData)
        End If

      ElseIf m_Type = ActionType.PropertyChange Then
        Dim btData() As Byte = m_tbPropertyValues.GetBytes
        bw.Write(btData.Length)
        If btData.Length > 0 Then
          bw.Write(btData)
        End If

      End If

      ' The RoleProtector's block sits between the table block and the trailing bytes, so its
      ' reader must consume exactly what its writer wrote.
      m_RoleProtector.WriteToStream(bw)
      bw.Write(CByte(m_GroupStructureType))
      bw.Write(CByte(m_ControlActionStyle))
      bw.Write(CByte(m_ItemOpenStyle))
      bw.Write(If(m_CustomString, ""))
      bw.Write(If(m_RibbonProperties, ""))

    End Sub

    ''' <summary>
    ''' Reads back the layout of WriteToStream field by field; a difference in order or count shifts
    ''' every later read.
    ''' </summary>
    Friend Sub ReadFromStream(br As System.IO.BinaryReader)

      m_Type = CType(br.ReadByte, ActionType)
      m_Key = br.ReadString
      m_PictureID = br.ReadString
      m_Parameters = br.ReadString
      m_CaptionKey = br.ReadString
      m_ToolTipTextKey = br.ReadString
      m_ActionTextKey = br.ReadString
      m_SQLRestriction = br.ReadString
      m_RestrictionStyle = CType(br.ReadByte, ActionRestrictionStyle)
      m_ShowInToolbar = CType(br.ReadByte, ActionShowInToolbar)
      m_Level = br.ReadInt32
      m_Order = br.ReadInt32

      ' A fresh Table is created only for the matching type; the other table keeps whatever it
      ' held before.
      If m_Type = ActionType.CreateItem Then

        m_tbDefaultValues = New Table

        ' A count of 0 leaves the new Table empty.
        Dim lCount As Integer = br.ReadInt32
        If lCount > 0 Then
          Dim data() As Byte = br.ReadBytes(lCount)
          m_tbDefaultValues.SetBytes(data)
        End If

      ElseIf m_Type = ActionType.PropertyChange Then

        m_tbPropertyValues = New Table
        Dim lCount As Integer = br.ReadInt32
        If lCount > 0 Then
          Dim data() As Byte = br.ReadBytes(lCount)
          m_tbPropertyValues.SetBytes(data)
        End If

      End If

      m_RoleProtector.ReadFromStream(br)
      m_GroupStructureType = CType(br.ReadByte, GroupStructureType)

      m_ControlActionStyle = CType(br.ReadByte, ControlActionAvailability)
      m_ItemOpenStyle = CType(br.ReadByte, BusinessItem.OpenStyle)
      m_CustomString = br.ReadString
      m_RibbonProperties = br.ReadString

    End Sub

  End Class

End Namespace
