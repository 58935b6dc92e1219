' Builds the list of menu actions for one business item, fills the item's "Actions" menu with
' them, and runs an action when its menu entry is chosen. The shared AddObjectActions takes a list
' of ActionInfo records, either from the item or from GetActionsToAdd, and hands each record to
' AddObjectAction, which picks a helper for phone, SMS, email, create-item, separator,
' property-change or method-call entries. An array of last-level keys carries the parent menu key
' for each nesting level through these calls. When an ObjectActions instance is passed in, every
' entry is wrapped in an ObjectAction and registered under a key. Readers such as Item, Count and
' Exists call Init first, so SetInfos builds the list lazily on first access, and Clear or Reset
' force a rebuild. ObjectAction maps the clicked menu key back to a number, address, linked item,
' property value or method and runs it.
Imports System.Diagnostics
Imports System.Globalization
Imports Nortavex
Imports Nortavex.ObjectModel
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.BusinessObjects.SharedActions
Imports Nortavex.Diagnostics
Imports System.Threading.Tasks
Imports OblaTec.BW2Global

Namespace BusinessObjects

    Partial Public Class ObjectActions
        Implements IDisposable

        ''' <summary>
        ''' Shared by every error log in this class, including the ones written from the nested
        ''' ObjectAction.
        ''' </summary>
        Private Shared ReadOnly ts As TraceSource = New TraceSource("LegacyTraceSource")

        ''' <summary>
        ''' Only keeps the item and its portal. No actions are built here; the list is filled lazily
        ''' the first time Init runs.
        ''' </summary>
        Public Sub New(ByVal BItem As BusinessItem)
            Me.m_BItem = BItem
            m_Portal = BItem.Portal
        End Sub

        ''' <summary>
        ''' Raised through OnActionInvoked when ObjectAction.Invoke meets an action type that has no
        ''' branch of its own (the Case Else), so the holder of this instance can handle it.
        ''' </summary>
        Public Event ActionInvoked(ByVal a As ObjectAction)

        ''' <summary>
        ''' Actions in the order they were registered. The values in m_Keys are indexes into this
        ''' list, so both collections must always be cleared together, as Clear and Dispose do.
        ''' </summary>
        Private m_Items As List(Of ObjectAction) = New List(Of ObjectAction)()
        ''' <summary>
        ''' Keys are compared ignoring case, so "Call" and "call" are the same entry. A stored value
        ''' is an index into m_Items; Exists reports a negative value as absent, and ExistsSeparator
        ''' reports it as present.
        ''' </summary>
        Private ReadOnly m_Keys As IDictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.InvariantCultureIgnoreCase)
        Private m_BItem As BusinessItem
        ''' <summary>
        ''' Set to True by SetInfos on success and by the Finally in AddObjectActions whenever this
        ''' instance is passed as oa. Set back to False by Clear, Reset and Dispose.
        ''' </summary>
        Private m_initialized As Boolean = False
        Private ReadOnly m_Portal As Portal

        ''' <summary>
        ''' Empties the key map, the list and the item's "Actions" menu together, so that no key
        ''' points at a stale index or a removed menu entry. Clear also resets the flag, so the next
        ''' read rebuilds everything.
        ''' </summary>
        Public Sub Clear()
            m_Keys.Clear()
            m_Items.Clear()
            m_initialized = False
            ' m_BItem is Nothing after Dispose, and the menu may not exist yet, so both are
            ' checked. An error while clearing the menu is swallowed so that the list is still
            ' reset.
            If Not m_BItem Is Nothing Then
                If m_BItem.Menus.KeyExists("Actions") Then
                    Try
                        m_BItem.Menus("Actions").Clear()
                    Catch
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Setting this to False has the same effect as Reset. Setting it to True makes Init skip
        ''' the build, so readers then see whatever is currently in the list.
        ''' </summary>
        Public Property IsInitialized As Boolean
            Get
                Return Me.m_initialized
            End Get
            Set(value As Boolean)
                Me.m_initialized = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the actions from the item's current property values and marks the instance as
        ''' initialized. Repeated calls return at once until Clear or Reset sets the flag back to
        ''' False.
        ''' </summary>
        Friend Sub SetInfos()
            Try
                If Me.m_initialized Then Return

                Me.Clear()

                Me.m_BItem.Menus("Actions").Clear()

                ' Maps each property name, ignoring case, to its SQL-formatted value;
                ' AddObjectActions passes this on to GetActionsToAdd. Binary, byte, colour and
                ' resolver-valued properties are left out, and a property whose GetValueSQL throws
                ' is skipped silently, so one bad value does not stop the build.
                Dim dict As System.Collections.IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
                Dim p As BusinessProperty
                For Each p In Me.m_BItem.Properties.GetProperties()
                    If p.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tBinary AndAlso p.DataType <> BusinessProperty.BusinessPropertyDataTypeEnum.tBytes AndAlso Not p.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tColor AndAlso Not TypeOf p.Value Is IResolver Then
                        Try
                            dict(p.Name) = p.GetValueSQL(True)
                        Catch
                        End Try
                    End If
                Next p

                ' Do not use p.DisplayValue to read on Browse
                ObjectActions.AddObjectActions(m_BItem, m_BItem.BusinessObject, m_BItem.ID, m_BItem.Menus("Actions"), dict, New ObjectActionsRequestContext(True, False, True), m_BItem, Me)

                ' Reached only when AddObjectActions returned normally. AddObjectActions already
                ' sets the same flag in its Finally, because Me is passed in as oa.
                Me.m_initialized = True
            Catch
                ' Any failure leaves an empty list with the flag False, so the next Init tries the
                ' whole build again.
                Me.Clear()
            End Try
        End Sub

        ''' <summary>
        ''' Appends the action and records its index, Count - 1, under the key. If the key is
        ''' already present (ignoring case), Dictionary.Add throws, but only after the action has
        ''' been appended to m_Items.
        ''' </summary>
        Public Sub AddObjectAction(ByVal key As String, ByVal objectAction As ObjectAction)
            Me.m_Items.Add(objectAction)
            Me.m_Keys.Add(key, m_Items.Count - 1)
        End Sub

        ''' <summary>
        ''' Describes the request for GetActionsToAdd: whether the caller owns the actions, whether
        ''' several rows are selected, and whether a context menu or the ribbon asked for them.
        ''' </summary>
        Public Structure ObjectActionsRequestContext
            Public Sub New(callerOwnsAcions As Boolean, multipleRowsSelected As Boolean, contextMenuActivated As Boolean)
                Me.CallerOwnsActions = callerOwnsAcions
                Me.MultipleRowsSelected = multipleRowsSelected
                Me.ContextMenuActivated = contextMenuActivated
                ' RibbonRefreshed is always the opposite of ContextMenuActivated. SetInfos passes
                ' (True, False, True), so there RibbonRefreshed is False.
                Me.RibbonRefreshed = Not contextMenuActivated
            End Sub

            Public ReadOnly CallerOwnsActions As Boolean
            Public ReadOnly MultipleRowsSelected As Boolean
            Public ReadOnly ContextMenuActivated As Boolean
            Public ReadOnly RibbonRefreshed As Boolean
        End Structure

        ''' <summary>
        ''' Adds menu entries under aMi for the item with this ID and object type. When oa is given,
        ''' it also registers an ObjectAction for each entry. If anItem does not hold the item's
        ''' data itself, the helpers open the item only when they need it, and it is closed before
        ''' the shared extender actions are added. Errors are logged and never thrown to the caller,
        ''' and the outer Finally marks oa as initialized in every case.
        ''' </summary>
        Public Shared Sub AddObjectActions(ByVal anItem As IControlDataProvider, ByVal BOInfo As Infos.BusinessObjectInfo, ByVal ID As Long, ByVal aMi As MenuItem, ByVal dict As System.Collections.IDictionary, ByVal context As ObjectActionsRequestContext, ByVal source As Object, Optional ByVal oa As ObjectActions = Nothing, Optional ActionsToAdd As IReadOnlyList(Of Infos.ActionInfo) = Nothing)
            Try
                Dim noEnabledActions, noDisabledActions As Boolean
                ' Holds one restriction style per configured action and is filled by
                ' GetActionsToAdd. An object with no ActionInfos gets a zero-length array, because
                ' VB declares the upper bound here as -1.
                Dim restrictionStyles(BOInfo.ActionInfos.Count - 1) As ActionInfo.ActionRestrictionStyle
                Dim sha = New SharedActions(aMi, source, ID, BOInfo)
                ' A list passed in by the caller wins. Otherwise, an item that provides its own
                ' data supplies its list through GetObjectActions. Otherwise ActionsToAdd stays
                ' Nothing, and the list is computed below.
                ActionsToAdd = If(ActionsToAdd Is Nothing AndAlso anItem.ProvidesItemData(ID), anItem.GetObjectActions(), ActionsToAdd)
                ' Only a list computed here is followed by the ItemExtender shared actions further
                ' down.
                Dim addShared As Boolean = False
                If ActionsToAdd Is Nothing Then
                    addShared = True
                    ActionsToAdd = ObjectActions.GetActionsToAdd(anItem, BOInfo, ID, aMi, dict, context, source, oa, noEnabledActions, noDisabledActions, restrictionStyles)
                Else
                    ' For a supplied list, both flags are set to True: noEnabledActions becomes
                    ' the bEnabled argument, so entries stay enabled, and noDisabledActions lets
                    ' ObjectAction wrappers be created. The restriction styles are recreated at
                    ' the list's size with the enum's default value.
                    noEnabledActions = True
                    noDisabledActions = True
                    ReDim restrictionStyles(ActionsToAdd.Count - 1)
                End If
                Dim structureToBeChecked = New List(Of ActionInfo)
                ' Slot n holds the FullKey of the last menu entry added at level n. Slot 0 is the
                ' root aMi, so an action at Level L is added under slot L-1. For example, a
                ' level-1 structure sets slot 1, and the level-2 actions after it hang beneath it.
                ' The 101 slots allow levels 0 to 100.
                Dim lastLevelKey = New String(100) {} 'leeren String..
                ' Runs parallel to lastLevelKey for the wrappers: each new wrapper's m_Parent is
                ' the last wrapper one level up. Slot 0 is never set, so wrappers at level 1 have
                ' no parent.
                Dim ob = New ObjectAction(100) {}
                Try
                    lastLevelKey(0) = aMi.FullKey
                    ' Passed ByRef to every helper call. The first helper that needs item data
                    ' opens the item once, and all later actions reuse it.
                    Dim BItem As BusinessItem = Nothing
                    Try
                    For i As Integer = 0 To ActionsToAdd.Count - 1
                        Dim AI = ActionsToAdd(i)

                        ' Structure nodes are remembered so that, after all their children have
                        ' been added, they can be removed, disabled or flattened.
                        If AI.m_Type = ActionInfo.ActionType.MenuStructure Then structureToBeChecked.Add(AI)

                        Dim mis = ObjectActions.AddObjectAction(anItem, BOInfo, ID, aMi, noEnabledActions, sha, restrictionStyles(i), lastLevelKey, BItem, AI)

                        ' Wrappers are created only when a target list exists and
                        ' noDisabledActions is True. Otherwise the menu entries are added but no
                        ' ObjectAction is registered for them.
                        If noDisabledActions AndAlso Not oa Is Nothing Then
                            For Each mi In mis
                                Dim a = New ObjectAction(oa, AI, mi)
                                a.m_Parent = ob(AI.Level - 1)
                                ob(AI.Level) = a
                                ' For a create-item action that targets a business object group,
                                ' the menu entry's key is stored as the "guid" parameter, which
                                ' Invoke passes to ICreateItemActionService. The entry is also
                                ' registered under that key, so each entry of the same action has
                                ' its own key.
                                If AI.Type = ActionInfo.ActionType.CreateItem AndAlso BOInfo.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(AI.CreateItemGuid) Then
                                    a.SetParameter("guid", mi.Key)
                                    oa.AddObjectAction(mi.Key, a)
                                ElseIf AI.Type = ActionInfo.ActionType.SendEmail OrElse AI.Type = ActionInfo.ActionType.PhoneCall OrElse AI.Type = ActionInfo.ActionType.SendSms Then
                                    oa.AddObjectAction(mi.Key, a)
                                Else
                                    ' All remaining types add at most one entry, so the action's
                                    ' own key is used.
                                    oa.AddObjectAction(a.Key, a)
                                End If
                            Next 'mi
                        End If
                    Next
                    Finally
                    ' Close BusinessItem if not loaded by caller
                    If Not anItem.ProvidesItemData(ID) Then BusinessItem.CloseItemIfOpen(BItem)
                    End Try

                    ' Both calls below pass sha, ID and BOInfo to methods named OnAddActionsMenu:
                    ' the first finds them on the item type through reflection, the second on the
                    ' item extenders. A failure here is logged and does not affect the entries
                    ' already added.
                    If addShared Then
                        ' Load optional shared actions of this BusinessObject's ItemExtender
                        Try
                            Call New ReflectionInfo(BOInfo.Portal.Application.BusinessItems().GetObjectType(BOInfo.ID), BOInfo.Portal, "OnAddActionsMenu", New Object() {sha, ID, BOInfo}).ForceInvokeAll(True)
                            BusinessItem.InvokeItemExtenderSharedMethodInvokeAll(BOInfo, True, "OnAddActionsMenu", sha, ID, BOInfo)
                        Catch ex As Exception
                            Nortavex.Diagnostics.Extensions.TraceSourceExtensions.Error1(ts, ex, "Failed to add shared actions")
                        End Try
                    End If

                    ' Structure post-processing: an empty structure is disabled if it is a
                    ' SubStructure and removed otherwise. A structure with at most
                    ' MaxChildrenCount children is flattened into its parent by
                    ' RemoveIntermediateNode. For example, with MaxChildrenCount 2, two children
                    ' are moved up, while three keep their submenu.
                    For Each [structure] In structureToBeChecked
                        ' A structure whose entry was never added, for example because its helper
                        ' failed, is skipped.
                        If Not aMi.KeyExists([structure].Key) Then Continue For
                        Dim mi = aMi([structure].Key)
                        Dim childrenCount = mi.GetChildren.Length
                        If childrenCount = 0 Then
                            If [structure].m_GroupStructureType = ActionInfo.GroupStructureType.SubStructure Then
                                mi.Enabled = False
                            Else
                                mi.Remove()
                            End If
                        ElseIf childrenCount <= [structure].MaxChildrenCount Then
                            mi.RemoveIntermediateNode()
                        End If

                        mi = Nothing
                    Next
                Catch ex As Exception
                    ' Logged only. The caller still gets whatever entries were added before the
                    ' failure.
                    Nortavex.Diagnostics.Extensions.TraceSourceExtensions.Error1(ts, ex, $"Failed to add actions to item [{anItem}], id [{ID}]")

                End Try
            Finally
                ' Set even after an error, so a failed build is not repeated on every access to
                ' the list.
                If Not oa Is Nothing Then oa.m_initialized = True
            End Try
        End Sub

        ''' <summary>
        ''' Sends one ActionInfo to its type-specific helper and returns the entries that helper
        ''' made. It then disables those entries when needed and records the last entry's FullKey as
        ''' the parent for the next deeper level. Exceptions are swallowed, and the value assigned
        ''' before the failure is returned, usually the empty array.
        ''' </summary>
        Private Shared Function AddObjectAction(ByVal anItem As IControlDataProvider, ByVal BOInfo As Infos.BusinessObjectInfo, ByVal ID As Long, ByVal aMi As MenuItem, ByVal bEnabled As Boolean, ByVal sha As SharedActions, ByVal ActionRestrictionStyle As ActionInfo.ActionRestrictionStyle, ByVal LastLevelKey() As String, ByRef bitem As BusinessItem, AI As ActionInfo) As IEnumerable(Of MenuItem)
            Dim mis As IEnumerable(Of MenuItem) = Array.Empty(Of MenuItem)()

            Try
                If AI.m_Type = ActionInfo.ActionType.PhoneCall Then
                    mis = ObjectActions.AddPhoneCallObjectAction(anItem, BOInfo, ID, aMi, bEnabled, LastLevelKey, bitem, AI)
                ElseIf AI.m_Type = ActionInfo.ActionType.SendEmail Then
                    mis = ObjectActions.AddEmailObjectAction(anItem, BOInfo, ID, aMi, bEnabled, LastLevelKey, bitem, AI)
                ElseIf AI.m_Type = ActionInfo.ActionType.SendSms Then
                    mis = ObjectActions.AddSmsObjectAction(anItem, BOInfo, ID, aMi, bEnabled, LastLevelKey, bitem, AI)
                ElseIf AI.Type = ActionInfo.ActionType.CreateItem Then
                    ' A known business object GUID gets a single create entry. Any other GUID is
                    ' handed to the group helper.
                    If anItem.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(AI.CreateItemGuid) Then
                        mis = ObjectActions.AddCreateItemObjectAction(anItem, aMi, LastLevelKey, AI)
                    Else
                        mis = ObjectActions.AddCreateBusinessGroupItemObjectAction(anItem, BOInfo, ID, aMi, bEnabled, LastLevelKey, AI)
                    End If
                ElseIf AI.Type = ActionInfo.ActionType.Separator Then
                    ' A separator returns no entry, so mis stays empty and the level's last key is
                    ' not moved.
                    ObjectActions.AddSeparatorObjectAction(aMi, LastLevelKey, AI)
                ElseIf AI.Type = ActionInfo.ActionType.PropertyChange Then
                    mis = New MenuItem() {ObjectActions.AddChangePropertyObjectAction(aMi, LastLevelKey, AI)}
                Else
                    mis = New MenuItem() {ObjectActions.AddMethodCallObjectAction(BOInfo, ID, aMi, sha, LastLevelKey, AI)}
                End If

                ' The null-conditional call also covers a helper that returned Nothing.
                If mis?.Any Then
                    ' An entry is disabled when the action itself is disabled, when its
                    ' restriction style is Disable, or when the caller passed bEnabled as False.
                    If Not AI.Enabled OrElse ActionRestrictionStyle = ActionInfo.ActionRestrictionStyle.Disable OrElse Not bEnabled Then
                        For Each mi In mis
                            mi.Enabled = False
                        Next mi
                    End If

                    ' Only the last entry's key is kept, so a deeper action after a multi-entry
                    ' action nests under that action's last entry.
                    LastLevelKey(AI.Level) = mis.Last().FullKey
                End If
            Catch
            End Try

            Return mis
        End Function

        ''' <summary>
        ''' Appends a separator under the entry of the parent level. The Nothing it returns is not
        ''' used by the caller.
        ''' </summary>
        Private Shared Function AddSeparatorObjectAction(aMi As MenuItem, LastLevelKey() As String, AI As ActionInfo) As MenuItem
            aMi(LastLevelKey(AI.Level - 1)).AddSeparatorItem()
            Return Nothing
        End Function


        ''' <summary>
        ''' Returns a single create entry only when the target business object exists and the user
        ''' may create it; otherwise it returns an empty array, so no entry is added.
        ''' </summary>
        Private Shared Function AddCreateItemObjectAction(ByVal anItem As IControlDataProvider, ByVal aMi As MenuItem, ByVal LastLevelKey() As String, ByVal AI As ActionInfo) As IEnumerable(Of MenuItem)
            Dim p As Portal = anItem.Portal
            If Not p.ConfigurationInfo.BusinessObjectInfos.Exists(AI.CreateItemGuid) Then Return Array.Empty(Of MenuItem)()
            Dim boi = p.ConfigurationInfo.BusinessObjectInfos(AI.CreateItemGuid)
            ' Also covers the indexer returning Nothing even though Exists succeeded.
            If boi Is Nothing Then Return Array.Empty(Of MenuItem)()
            If Not String.IsNullOrEmpty(boi.SecurityGroupGUID) Then
                ' What is the best ItemPermission in this context? Everything is possible with CR / DL esp. on the same level.
                ' For the condition, GetActionsToAdd() seems to suggest that 'ItemPermission.ViewCreate' seems to be the best choice.
                If boi.SecurityGroupGUID <> "@!ADMIN" AndAlso Not p.User.HasPermission(boi.SecurityGroupGUID, ItemPermission.ViewCreate, boi, 0, anItem) Then Return Array.Empty(Of MenuItem)()
            End If
            Return {ObjectActions.AddActionMenuItem(aMi, LastLevelKey(AI.Level - 1), AI)}
        End Function

        ''' <summary>
        ''' Offers one call entry per non-empty phone number of the item, or, if it has none, of the
        ''' item linked through the property named in m_CustomString. Returns an empty array when no
        ''' telephone handler can call, or when no numbers are found.
        ''' </summary>
        Private Shared Function AddPhoneCallObjectAction(ByVal anItem As IControlDataProvider, ByVal BOInfo As Infos.BusinessObjectInfo, ByVal ID As Long, ByVal aMi As MenuItem, ByVal bEnabled As Boolean, ByVal LastLevelKey() As String, ByRef bitem As BusinessItem, AI As ActionInfo) As IEnumerable(Of MenuItem)
            Dim portal As Portal = anItem.Portal
            ' A missing TelephoneHandler counts as unable to call.
            If Not If(portal.Application.TelephoneHandler?.CanCall(), False) Then Return Array.Empty(Of MenuItem)()

            ' Returns early, without opening the item, when the object type has no phone or
            ' cell-phone property and no link property is configured.
            If Not BOInfo.PropertyInfos.Any(Function(p) p.m_ContentType = PropertyInfo.ContentType.ctPhoneNumber OrElse
                                                p.m_ContentType = PropertyInfo.ContentType.ctCellPhone) AndAlso
                  String.IsNullOrEmpty(AI.m_CustomString) Then Return Array.Empty(Of MenuItem)() ' empty container

            ' The item is opened read-only at most once and passed back through the ByRef
            ' argument. AddObjectActions closes it later if anItem did not provide it.
            If bitem Is Nothing Then
                If anItem.ProvidesItemData(ID) Then
                    bitem = DirectCast(anItem, BusinessItem)
                Else
                    bitem = portal.OpenItem(ID, BusinessItem.OpenStyle.OpenReadOnly, BOInfo)
                End If
            End If

            ' Get open propertjes with phone numbers as values
            Dim phoneProperties As List(Of (String, String)) = New List(Of (String, String))()
            For Each p In bitem.Properties.GetProperties
                If p.IsPhoneNumber AndAlso Not String.IsNullOrEmpty(p.DisplayValue()) Then
                    phoneProperties.Add((p.Name, p.DisplayValue()))
                End If
            Next

            Dim additionalKey As String = ""
            ' The linked item is used only when the item itself has no numbers.
            If phoneProperties.Count = 0 AndAlso AI.m_CustomString <> "" AndAlso bitem.Properties.Exists(AI.m_CustomString) Then
                ' look via Datalink
                Dim currentItem As BusinessItem = Nothing
                Try
                    Dim datalinkproperty = bitem.Properties(AI.m_CustomString)
                    If datalinkproperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                        ' The link property must hold an ID or a GUID. For any other data type,
                        ' currentItem stays Nothing and nothing is added.
                        currentItem = bitem.OpenItem(CLng(datalinkproperty.Value))
                    ElseIf datalinkproperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                        currentItem = bitem.OpenItem(CStr(datalinkproperty.Value))
                    End If

                    ' Get open propertjes with phone numbers as values
                    If currentItem IsNot Nothing Then
                        For Each p In currentItem.Properties.GetProperties()
                            If p.IsPhoneNumber AndAlso Not String.IsNullOrEmpty(p.DisplayValue()) Then
                                phoneProperties.Add((p.Name, p.DisplayValue()))
                            End If
                        Next p

                        ' Keys get the link property as a prefix, so Invoke can split on "/" and
                        ' read the number from the linked item. For example, link "Company" and
                        ' property "Phone" give the key "Company/Phone".
                        additionalKey = $"{AI.m_CustomString}/"
                    End If

                    datalinkproperty = Nothing
                Finally
                    ' The linked item is closed here. Invoke opens it again when the entry is
                    ' clicked.
                    BusinessItem.CloseItemIfOpen(currentItem)
                End Try
            End If

            ' if no phoneProperties - exit
            If Not phoneProperties.Any Then Return Array.Empty(Of MenuItem)()

            ' optimize the number of options - if two properties with the same numbers at the same item
            phoneProperties = phoneProperties.Distinct().ToList()

            ' create menu item structure 
            Dim amiPhoneCall As MenuItem
            ' More numbers than MaxChildrenCount get their own submenu; otherwise they go straight
            ' into the parent entry. For example, with MaxChildrenCount 1, two numbers produce a
            ' submenu holding two entries.
            If phoneProperties.Count > AI.MaxChildrenCount Then
                amiPhoneCall = ObjectActions.AddActionMenuItem(aMi, LastLevelKey(AI.Level - 1),
                    AI.Key.ToLower(System.Globalization.CultureInfo.InvariantCulture),
                    AI.CurrentCaptionKey.CoalesceNullOrEmpty("ActionPrefix_Structure_PhoneCall"),
                    AI.CurrentPictureID.CoalesceNullOrEmpty("Phone"),
                    AI.ToolTipTextKey.CoalesceNullOrEmpty("TTTPhoneCall"))
            Else
                amiPhoneCall = aMi(LastLevelKey(AI.Level - 1))
            End If

            Dim result = New List(Of MenuItem)
            ' fill the menu with phone numbers
            For Each phone In phoneProperties.OrderBy(Function(s) s.Item2)
                Dim text As String = $"{portal.Translation.GetFieldCurrentCaption("ActionPrefix_PhoneCall")} {phone.Item2} ({portal.Translation.GetFieldCurrentCaption(phone.Item1)})"
                ' The key is the optional link prefix plus the property name; Invoke reads the
                ' number back from this key.
                Dim mi As MenuItem = amiPhoneCall.Add($"{additionalKey}{phone.Item1}", text, "Phone", "")
                If Not bEnabled Then mi.Enabled = False
                result.Add(mi)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Works like the phone-call helper, but requires an active SMS connector and appends
        ''' ";sms" to every key. It also uses the phone-call caption, picture and tooltip defaults
        ''' for its submenu.
        ''' </summary>
        Private Shared Function AddSmsObjectAction(ByVal anItem As IControlDataProvider, ByVal BOInfo As Infos.BusinessObjectInfo, ByVal ID As Long, ByVal aMi As MenuItem, ByVal bEnabled As Boolean, ByVal LastLevelKey() As String, ByRef bitem As BusinessItem, AI As ActionInfo) As IEnumerable(Of MenuItem)
            Dim portal As Portal = anItem.Portal
            If Not portal.ActiveSmsConnectorExists() Then Return Array.Empty(Of MenuItem)()

            ' The quick exit looks only for cell-phone properties, but the collection below takes
            ' every property where IsPhoneNumber is True.
            If Not BOInfo.PropertyInfos.Any(Function(p) p.m_ContentType = PropertyInfo.ContentType.ctCellPhone) AndAlso
                  String.IsNullOrEmpty(AI.m_CustomString) Then Return Array.Empty(Of MenuItem)() ' empty container

            If bitem Is Nothing Then
                If anItem.ProvidesItemData(ID) Then
                    bitem = DirectCast(anItem, BusinessItem)
                Else
                    bitem = portal.OpenItem(ID, BusinessItem.OpenStyle.OpenReadOnly, BOInfo)
                End If
            End If

            ' Get open propertjes with phone numbers as values
            Dim phoneProperties As List(Of (String, String)) = New List(Of (String, String))()
            For Each p In bitem.Properties.GetProperties
                If p.IsPhoneNumber AndAlso Not String.IsNullOrEmpty(p.DisplayValue()) Then
                    phoneProperties.Add((p.Name, p.DisplayValue()))
                End If
            Next

            Dim additionalKey = ""
            ' As for calls, the item linked through m_CustomString is searched only when the item
            ' itself has no numbers; its property names are prefixed with "<link>/".
            If phoneProperties.Count = 0 AndAlso AI.m_CustomString <> "" AndAlso bitem.Properties.Exists(AI.m_CustomString) Then
                ' look via Datalink
                Dim datalinkproperty As BusinessProperty
                Dim currentItem As BusinessItem = Nothing

                Try
                    datalinkproperty = bitem.Properties(AI.m_CustomString)
                    If datalinkproperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                        currentItem = bitem.OpenItem(CLng(datalinkproperty.Value))
                    ElseIf datalinkproperty.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                        currentItem = bitem.OpenItem(CStr(datalinkproperty.Value))
                    End If

                    ' Get open propertjes with phone numbers as values
                    If currentItem IsNot Nothing Then
                        For Each p In currentItem.Properties.GetProperties()
                            If p.IsPhoneNumber AndAlso Not String.IsNullOrEmpty(p.DisplayValue()) Then
                                phoneProperties.Add((p.Name, p.DisplayValue()))
                            End If
                        Next p

                        additionalKey = $"{AI.m_CustomString}/"
                    End If

                    datalinkproperty = Nothing
                Finally
                    BusinessItem.CloseItemIfOpen(currentItem)
                End Try
            End If

            ' if no phoneProperties - exit
            If Not phoneProperties.Any Then Return Array.Empty(Of MenuItem)()

            ' optimize the number of options - if two properties with the same numbers at the same item
            phoneProperties = phoneProperties.Distinct.ToList()

            Dim result = New List(Of MenuItem)
            ' create menu item structure 
            Dim amiSmsCall As MenuItem
            ' More numbers than MaxChildrenCount go into a submenu; otherwise the entries are
            ' added directly under the parent level.
            If phoneProperties.Count > AI.MaxChildrenCount Then
                amiSmsCall = ObjectActions.AddActionMenuItem(aMi, LastLevelKey(AI.Level - 1),
                    AI.Key.ToLower(System.Globalization.CultureInfo.InvariantCulture),
                    AI.CurrentCaptionKey.CoalesceNullOrEmpty("ActionPrefix_Structure_PhoneCall"),
                    AI.CurrentPictureID.CoalesceNullOrEmpty("Phone"),
                    AI.ToolTipTextKey.CoalesceNullOrEmpty("TTTPhoneCall"))
            Else
                amiSmsCall = aMi(LastLevelKey(AI.Level - 1))
            End If

            ' fill the menu with phone numbers
            For Each phone In phoneProperties.OrderBy(Function(s) s.Item2)
                Dim text As String = $"{portal.Translation.GetFieldCurrentCaption("ActionPrefix_PhoneSms")} {phone.Item2} ({portal.Translation.GetFieldCurrentCaption(phone.Item1)})"
                ' Invoke removes the four-character ";sms" suffix to get back the property name or
                ' the "link/property" path.
                Dim mi As MenuItem = amiSmsCall.Add($"{additionalKey}{phone.Item1};sms", text, "ClbSMS", "")
                If Not bEnabled Then mi.Enabled = False
                result.Add(mi)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Builds "mailto:" entries from the item's email addresses. The first address goes
        ''' directly under the parent; the rest go into a "SendEmail:AdditionalEmails" submenu. With
        ''' no addresses, an action whose restriction style is Disable shows a disabled placeholder;
        ''' any other style returns an empty array.
        ''' </summary>
        Private Shared Function AddEmailObjectAction(ByVal anItem As IControlDataProvider, ByVal BOInfo As Infos.BusinessObjectInfo, ByVal ID As Long, ByVal aMi As MenuItem, ByVal bEnabled As Boolean, ByVal LastLevelKey() As String, ByRef bitem As BusinessItem, AI As ActionInfo) As IEnumerable(Of MenuItem)
            Dim portal As Portal = anItem.Portal

            If bitem Is Nothing Then
                If anItem.ProvidesItemData(ID) Then
                    ' Unlike the phone and SMS helpers, the item is opened with the default style
                    ' rather than OpenReadOnly.
                    bitem = DirectCast(anItem, BusinessItem)
                Else
                    'Lock -Sperre war notwendig, da sonst zB bei der Mail Zuweisung Anlage in outlook
                    'in den Properties der Anlage nicht die neuen Mailadressen da sind. 
                    bitem = portal.OpenItem(ID)
                End If
            End If

            ' Each pair's Key is the address, and its Value is an optional caption key for the
            ' address label.
            Dim EmailAddresses As List(Of KeyValuePair(Of String, String)) = bitem.QueryEmailAddresses()

            If Not EmailAddresses.Any AndAlso AI.m_RestrictionStyle <> ActionInfo.ActionRestrictionStyle.Disable Then Return Array.Empty(Of MenuItem)()

            Dim result = New List(Of MenuItem)
            Dim amiEmail As MenuItem = aMi(LastLevelKey(AI.Level - 1))
            ' The disabled placeholder is not added to result. AddObjectAction therefore records
            ' no level key for it, and no ObjectAction is registered.
            If EmailAddresses.Count = 0 Then
                amiEmail = amiEmail.Add(AI.Key.ToLower(System.Globalization.CultureInfo.InvariantCulture),
                    AI.CurrentCaptionKey.CoalesceNullOrEmpty("ActionPrefix_Structure_Email"),
                    AI.CurrentPictureID.CoalesceNullOrEmpty("mail"),
                    AI.ToolTipTextKey)
                amiEmail.Enabled = False
            Else
                ' The prefix gets a trailing space only when it is not empty. For example, prefix
                ' P, address A and label L give the caption "P A (L)", where P and L are
                ' translated and an empty label drops the brackets.
                Dim additionalKey As String = AI.GetCaptionByKey("ActionPrefix_Email", BOInfo.BusinessSolutionGUID)
                If additionalKey <> "" Then additionalKey = additionalKey & " "
                Dim text As String = additionalKey & EmailAddresses(0).Key
                If EmailAddresses(0).Value <> "" Then
                    text = text & " (" & AI.GetCaptionByKey(EmailAddresses(0).Value, BOInfo.BusinessSolutionGUID) & ")"
                End If
                ' Invoke takes the address straight from this key, after the "mailto:" part.
                Dim mi As MenuItem = amiEmail.Add("mailto:" & EmailAddresses(0).Key, text, "Mail", "")
                If Not bEnabled Then mi.Enabled = False
                result.Add(mi)
                If EmailAddresses.Count > 1 Then
                    ' From here on, amiEmail is the submenu, so every further address is added
                    ' inside it.
                    amiEmail = amiEmail.Add("SendEmail:AdditionalEmails",
                        "EmailActionAdditionalEmailAddresses",
                        AI.CurrentPictureID.CoalesceNullOrEmpty("mail"),
                        AI.ToolTipTextKey)

                    For i = 1 To EmailAddresses.Count - 1
                        text = additionalKey & EmailAddresses(i).Key
                        If EmailAddresses(i).Value <> "" Then
                            text = text & " (" & AI.GetCaptionByKey(EmailAddresses(i).Value, BOInfo.BusinessSolutionGUID) & ")"
                        End If
                        mi = amiEmail.Add("mailto:" & EmailAddresses(i).Key, text, "Mail", "")
                        If Not bEnabled Then mi.Enabled = False
                        result.Add(mi)
                    Next i
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' Adds an entry under the entry at lastLevelKey, with the action key lower-cased using the
        ''' invariant culture and the action's current caption, picture and tooltip.
        ''' </summary>
        Private Shared Function AddActionMenuItem(ByVal aMi As MenuItem, ByVal lastLevelKey As String, ByVal actionInfo As ActionInfo) As MenuItem
            Return aMi(lastLevelKey).Add(
                actionInfo.Key.ToLower(CultureInfo.InvariantCulture),
                actionInfo.CurrentCaptionKey,
                actionInfo.CurrentPictureID,
                actionInfo.ToolTipTextKey)
        End Function

        ''' <summary>
        ''' Same as the overload above, but with the key, caption, picture and tooltip given
        ''' explicitly.
        ''' </summary>
        Private Shared Function AddActionMenuItem(ByVal aMi As MenuItem, ByVal lastLevelKey As String, key As String,
                                                  captionKey As String, pictureID As String, toolTipTextKey As String) As MenuItem
            Return aMi(lastLevelKey).Add(key, captionKey, pictureID, toolTipTextKey)
        End Function

        ''' <summary>
        ''' Adds a method entry through the shared-action helper under the entry at lastLevelKey.
        ''' </summary>
        Private Shared Function AddSharedActionMenuItem(ByVal sha As SharedActions, ByVal aMi As MenuItem, ByVal lastLevelKey As String, method As Reflection.MethodInfo,
                                                        ByVal key As String, ByVal captionKey As String, ByVal pictureID As String,
                                                        ByVal toolTipTextKey As String) As MenuItem
            Return sha.AddSharedActionToMenu(aMi(lastLevelKey), method, key, captionKey, pictureID, toolTipTextKey)
        End Function

        ''' <summary>
        ''' Every reader below calls this first, so the list is built on first use and after every
        ''' Reset.
        ''' </summary>
        Public Sub Init()
            If Not Me.m_initialized Then SetInfos()
        End Sub

        ''' <summary>
        ''' Only clears the flag. The old entries stay until the next Init, when SetInfos clears
        ''' them and builds again.
        ''' </summary>
        Public Sub Reset()
            Me.m_initialized = False
        End Sub

        ''' <summary>
        ''' Looks the key up ignoring case. An unknown key throws ArgumentException instead of
        ''' returning Nothing, so callers that are unsure should check Exists first.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Key As String) As ObjectAction
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Me.Init()
                If Me.m_Keys.ContainsKey(Key) Then
                    Dim idx As Integer = Me.m_Keys(Key)
                    If idx < 0 Then
                        Throw New System.ArgumentException("unknown key")
                    Else
                        Return Me.m_Items(idx)
                    End If
                Else
                    Throw New System.ArgumentException("unknown key")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Valid indexes run from 0 to Count - 1; any other value throws ArgumentException.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal Index As Integer) As ObjectAction
            <System.Diagnostics.DebuggerStepThrough()> _
            Get
                Me.Init()
                If Index >= 0 AndAlso Index < Me.m_Items.Count Then
                    Return Me.m_Items.Item(Index)
                Else
                    Throw New System.ArgumentException("index out of range")
                End If
            End Get
        End Property

        ''' <summary>
        ''' Reading Count builds the list first, so the result reflects the actions currently
        ''' offered.
        ''' </summary>
        Public ReadOnly Property Count() As Integer
            <DebuggerStepThrough()> _
            Get
                Me.Init()
                Return Me.m_Items.Count

            End Get
        End Property

        ''' <summary>
        ''' An empty key returns False without building the list. Otherwise a registered key whose
        ''' index is not negative counts as present.
        ''' </summary>
        <DebuggerStepThrough()> _
        Public Function Exists(ByVal Key As String) As Boolean
            If Key = "" Then Return False
            Me.Init()
            If Me.m_Keys.ContainsKey(Key) Then
                Return Me.m_Keys(Key) >= 0
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' True only for a registered key whose stored index is negative.
        ''' </summary>
        <DebuggerStepThrough()> _
        Public Function ExistsSeparator(ByVal Key As String) As Boolean
            If Key = "" Then Return False
            Me.Init()
            If Me.m_Keys.ContainsKey(Key) Then
                Return Me.m_Keys(Key) < 0
            Else
                Return False
            End If
        End Function

        Private Sub OnActionInvoked(ByVal objectAction As ObjectAction)
            RaiseEvent ActionInvoked(objectAction)
        End Sub

        ''' <summary>
        ''' Errors are ignored throughout. Afterwards m_Items and m_BItem are Nothing, so the
        ''' instance must not be read again.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            On Error Resume Next
            Me.m_Keys.Clear()
            Me.m_Items.Clear()
            Me.m_Items = Nothing
            Me.m_initialized = False
            Me.m_BItem = Nothing
        End Sub

        ''' <summary>
        ''' One executable action. It ties an ActionInfo to its menu entry and to the ObjectActions
        ''' that owns the business item, parses the action's parameters, and runs the action when
        ''' the entry is clicked or Invoke is called.
        ''' </summary>
        Public Class ObjectAction
            ' Actions in Command Bar and on Toolbar
            Private m_Actions As ObjectActions
            ''' <summary>
            ''' Set by AddObjectActions to the last wrapper one level up; Nothing for level-1
            ''' actions.
            ''' </summary>
            Friend m_Parent As ObjectAction

            ''' <summary>
            ''' Declared WithEvents so that m_MenuItem_OnClick receives the entry's clicks.
            ''' </summary>
            Private WithEvents m_MenuItem As MenuItem

            Friend m_Info As ActionInfo
            ''' <summary>
            ''' Parameter names are stored lower-case. AddObjectActions may add "guid" through
            ''' SetParameter.
            ''' </summary>
            Private m_Parameters As Hashtable
            ''' <summary>
            ''' The entry that started the current invocation. It is set before Invoke runs and
            ''' cleared afterwards, and the phone, email, SMS and property-change branches read its
            ''' key.
            ''' </summary>
            Private m_InvokingMenuItem As MenuItem
            ''' <summary>
            ''' Per lower-case property name, keeps the value chosen in a browse dialog or supplied
            ''' by a "PropertyChanged:" key. It lives as long as this wrapper, so a later invocation
            ''' reuses the value without asking again.
            ''' </summary>
            Private m_BrowseValue As New Hashtable

            Public Sub New(ByVal Actions As ObjectActions, ByVal AI As ActionInfo, ByVal a As MenuItem)
                Me.m_Actions = Actions
                Me.m_Info = AI
                Me.m_MenuItem = a
                Me.m_Parameters = New Hashtable()
                'Note: Parameter values in AI = "emailaddresses=to'mail1'cc'mail2';subject=subject;body=body;attachment=attachment"
                'resolve m_Parameters: mm= "emailaddresses" , tt="to'mail1'cc'mail2"
                Dim s() As String = Split(AI.m_Parameters, ";")
                Dim i As Integer
                ' Each ";"-separated piece must split into exactly two parts on "="; any other
                ' piece is dropped. For example, "name=Foo; x; a=b=c" yields only name → "Foo".
                ' The name is lower-cased and trimmed and the value is trimmed. A repeated name
                ' makes Hashtable.Add throw from the constructor.
                For i = 0 To s.GetUpperBound(0)
                    Dim ss() As String = Split(s(i), "=")
                    If ss.Length = 2 Then
                        Dim mm As String = ss(0).ToLower(CultureInfo.InvariantCulture).Trim
                        Dim tt As String = ss(1).Trim
                        Me.m_Parameters.Add(mm, tt)
                    End If
                Next i
            End Sub

            ''' <summary>
            ''' Stores the key exactly as given. GetParameter lower-cases its lookup key, so a key
            ''' set here is found only if it is already lower-case, as "guid" is.
            ''' </summary>
            Friend Sub SetParameter(key As String, value As Object)
                Me.m_Parameters(key) = value
            End Sub

            ''' <summary>
            ''' Lookup ignores the case of Key; an empty or unknown key returns Nothing.
            ''' </summary>
            Public Function GetParameter(ByVal Key As String) As Object
                If Key = "" Then Return Nothing
                Key = Key.ToLower(CultureInfo.InvariantCulture)
                If Me.m_Parameters.ContainsKey(Key) Then
                    Return Me.m_Parameters(Key)
                Else
                    Return Nothing
                End If
            End Function

            <DebuggerStepThrough()> _
            Public Function IsExecutable() As Boolean
                ' Executable exactly when the action is not protected for the owning item.
                Return Not Me.m_Info.Protected(Me.m_Actions.m_BItem)
            End Function

            ''' <summary>
            ''' Runs Invoke through the item's ExecuteAsInteractive. Security and localizable inner
            ''' exceptions are rethrown on their own. A PelriVexException becomes a
            ''' BW2SecurityException built from its Mark. A data exception is handled by the item.
            ''' Every other exception propagates unchanged. The Finally always clears the invoking
            ''' entry.
            ''' </summary>
            Private Sub m_MenuItem_OnClick(ByVal sender As MenuItem, ByVal Button As MouseButtons) Handles m_MenuItem.OnClick
                m_InvokingMenuItem = sender
                m_Actions.m_BItem.ExecuteAsInteractive(
                    Sub(interactive As IInteractive)
                        Try
                            Me.Invoke()
                        Catch ex As BW2Exception When TypeOf ex.InnerException Is BW2SecurityException
                            Throw ex.InnerException
                        Catch ex As BW2Exception When TypeOf ex.InnerException Is PelriVexException
                            Throw New BW2SecurityException(CStr(CType(ex.InnerException, PelriVexException).Mark))
                        Catch ex As BW2Exception When TypeOf ex.InnerException Is LocalizableException
                            Throw ex.InnerException
                        Catch ex As BW2Exception When TypeOf ex.InnerException Is BW2DataException
                            Me.m_Actions.m_BItem.HandleDataException(CType(ex.InnerException, BW2DataException))
                        Finally
                            m_InvokingMenuItem = Nothing
                        End Try
                    End Sub, Me)
            End Sub

            ''' <summary>
            ''' Same as the public Invoke, but with the invoking entry set, so that branches keyed
            ''' on the clicked entry can read it.
            ''' </summary>
            Friend Function Invoke(ByVal sender As MenuItem) As Object
                m_InvokingMenuItem = sender
                Try
                    Return Me.Invoke()
                Finally
                    m_InvokingMenuItem = Nothing
                End Try
            End Function

            ''' <summary>
            ''' Runs the action and returns the business item it created or copied, or Nothing.
            ''' Order of steps: an invalid definition returns Nothing, a protected action throws, an
            ''' unsaved databound item is saved first for some types, the type-specific branch runs,
            ''' an optional save follows, and the timing is logged last.
            ''' </summary>
            Public Function Invoke(Optional ByVal CreateItemScript As DBScript = Nothing) As Object
                If Me.m_Actions.m_BItem.InvalidDefinition Then Return Nothing

                If Me.m_Info.Protected(Me.m_Actions.m_BItem) Then Throw New System.Exception("action is protected")
                Dim bc As Portal = Me.m_Actions.m_BItem.Portal
                Dim t As DateTime = New DateTime()
                Dim title As String = ""
                ' t and title are filled only when timing is logged; the Finally checks the same
                ' flag before using them.
                If Portal.LogGetTables Then
                    t = DateTime.Now
                    title = " Invoke method " & Me.m_Info.Key & " (" & Me.m_Info.CurrentCaption & ")"
                End If
                Try
                    ' ID 0 on a databound object marks an item that has not been saved. For
                    ' attachment, create-item and method actions it is saved before the action
                    ' runs. A data exception aborts the action after being raised on the item,
                    ' unless the item is Silent, in which case the exception propagates.
                    If Me.m_Actions.m_BItem.ID = 0 AndAlso
                       Me.m_Actions.m_BItem.BusinessObject.Type = Infos.BusinessObjectInfo.ObjectType.Databound Then
                        Select Case Me.m_Info.m_Type
                            Case ActionInfo.ActionType.AddAttachment,
                                 ActionInfo.ActionType.CreateItem
                                'Kein Fehler wenn kein Autosave
                                Try
                                    Me.m_Actions.m_BItem.Save()
                                Catch ex As BW2DataException When Not Me.m_Actions.m_BItem.Silent
                                    Me.m_Actions.m_BItem.RaiseOnDataException(ex)
                                    Return Nothing
                                End Try
                            Case ActionInfo.ActionType.Method
                                ' look flag of calling convention
                                If (Me.m_Info.CallableActionMode And CallableActionMode.DisableNewItemAutoSave) <> 0 Then Exit Select

                                'Kein Fehler wenn kein Autosave
                                Try
                                    Me.m_Actions.m_BItem.Save()
                                Catch ex As BW2DataException When Not Me.m_Actions.m_BItem.Silent
                                    Me.m_Actions.m_BItem.RaiseOnDataException(ex)
                                    Return Nothing
                                End Try
                        End Select
                    End If

                    Dim objToReturn As BusinessItem = Nothing
                    Select Case Me.m_Info.m_Type
                        Case ActionInfo.ActionType.PhoneCall
                            ' With no invoking entry, the phone-call branch does nothing.
                            If Not m_InvokingMenuItem Is Nothing Then
                                Dim phoneProperty As String = Me.m_InvokingMenuItem.Key
                                Dim props As BusinessProperties = Me.m_Actions.m_BItem.Properties
                                Dim phoneNumber As String = ""
                                ' The key is either a property on this item or a "link/property"
                                ' path, as built by AddPhoneCallObjectAction.
                                If props.Exists(phoneProperty) Then
                                    phoneNumber = props(phoneProperty).DisplayValue()
                                ElseIf Me.m_Info.m_CustomString <> "" AndAlso props.Exists(Me.m_Info.m_CustomString) Then
                                    Dim dl = props(Me.m_Info.m_CustomString)
                                    If dl.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                                        objToReturn = Me.m_Actions.m_BItem.OpenItem(CLng(dl.Value))
                                    ElseIf dl.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                                        objToReturn = Me.m_Actions.m_BItem.OpenItem(CStr(dl.Value))
                                    End If
                                    If Not objToReturn Is Nothing Then
                                        ' Index 1 of the split is the property name after "/" in
                                        ' the linked item's key.
                                        phoneProperty = Split(phoneProperty, "/")(1)
                                        phoneNumber = objToReturn.Properties(phoneProperty).DisplayValue
                                        objToReturn.Close()
                                    End If
                                    dl = Nothing
                                End If
                                ' An empty number places no call.
                                If phoneNumber <> "" Then
                                    Me.m_Actions.m_BItem.Application.TelephoneHandler.CreateOutgoingCall(phoneNumber, Me.m_Actions.m_BItem)
                                End If
                                props = Nothing
                            End If
                        Case ActionInfo.ActionType.SendEmail
                            If Not m_InvokingMenuItem Is Nothing Then
                                Dim bi As BusinessItem
                                Dim sEmailProperty As String = Me.m_InvokingMenuItem.Key
                                Dim props As BusinessProperties = Me.m_Actions.m_BItem.Properties
                                Dim tbEmailAddress As String = ""
                                ' The key has one of three forms: "mailto:address", a property
                                ' name on this item, or a "link/property" path.
                                If sEmailProperty.StartsWith("mailto:") Then
                                    tbEmailAddress = sEmailProperty.Substring("mailto:".Length)
                                ElseIf props.Exists(sEmailProperty) Then
                                    tbEmailAddress = props(sEmailProperty).DisplayValue()
                                ElseIf Me.m_Info.m_CustomString <> "" AndAlso props.Exists(Me.m_Info.m_CustomString) Then
                                    Dim dl = props(Me.m_Info.m_CustomString)
                                    If dl.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                                        objToReturn = Me.m_Actions.m_BItem.OpenItem(CLng(dl.Value))
                                    ElseIf dl.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                                        objToReturn = Me.m_Actions.m_BItem.OpenItem(CStr(dl.Value))
                                    End If
                                    If Not objToReturn Is Nothing Then
                                        sEmailProperty = Split(sEmailProperty, "/")(1)
                                        tbEmailAddress = objToReturn.Properties(sEmailProperty).DisplayValue
                                        objToReturn.Close()
                                    End If
                                    dl = Nothing
                                End If
                                ' Email wird jetzt mit CreateEmail/On_BWCreateEmail erstellt um den
                                ' Fall zu vermeiden, dass eine Exception im Mailerstellungsprozess
                                ' auftritt und gleichzeitig eine leere Mail erstellt wird
                                If tbEmailAddress <> "" Then
                                    bi = Nothing
                                    Try
                                        ' A failure in CreateEmail is swallowed. If no email item
                                        ' results, the code falls back to starting the "mailto:"
                                        ' address as a process; otherwise the new email item is
                                        ' shown.
                                        bi = Me.m_Actions.m_BItem.Portal.CreateEmail(tbEmailAddress, m_Actions.m_BItem)
                                    Catch
                                    End Try
                                    If bi Is Nothing Then
                                        Process.Start("mailto:" & tbEmailAddress)
                                    Else
                                        bi.Show()
                                    End If
                                End If
                                props = Nothing
                            End If
                        Case ActionInfo.ActionType.SendSms
                            ' get the propertyname --> which cell should be called
                            Dim propertyname As String = Left(Me.m_InvokingMenuItem.Key, Me.m_InvokingMenuItem.Key.Length - 4)
                            ' get the cell Number
                            Dim smsProps As BusinessProperties = Me.m_Actions.m_BItem.Properties
                            Dim cellNumber As String = ""
                            If smsProps.Exists(propertyname) Then
                                cellNumber = smsProps(propertyname).DisplayValue()
                            ElseIf Me.m_Info.m_CustomString <> "" AndAlso smsProps.Exists(Me.m_Info.m_CustomString) Then
                                Dim dl = smsProps(Me.m_Info.m_CustomString)
                                Dim linkedItem As BusinessItem = Nothing
                                If dl.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                                    linkedItem = Me.m_Actions.m_BItem.OpenItem(CLng(dl.Value))
                                ElseIf dl.DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tGUID Then
                                    linkedItem = Me.m_Actions.m_BItem.OpenItem(CStr(dl.Value))
                                End If
                                If Not linkedItem Is Nothing Then
                                    Try
                                        cellNumber = linkedItem.Properties(Split(propertyname, "/")(1)).DisplayValue()
                                    Finally
                                        BusinessItem.CloseItemIfOpen(linkedItem)
                                    End Try
                                End If
                                dl = Nothing
                            End If
                            ' create new sms
                            Dim bi As BusinessItem = Nothing
                            ' CreateSms is called even when cellNumber is empty. A failure is
                            ' logged and nothing is shown; unlike the email branch, there is no
                            ' fallback.
                            Try
                                bi = Me.m_Actions.m_BItem.Portal.CreateSms(cellNumber, Me.m_Actions.m_BItem)
                            Catch ex As Exception
                                Nortavex.Diagnostics.Extensions.TraceSourceExtensions.Error1(ts, ex, $"Failed to create sms on item [{m_Actions?.m_BItem}]")
                            End Try
                            If Not bi Is Nothing Then bi.Show()
                        Case ActionInfo.ActionType.CreateItem
                            ' Without a "guid" parameter, set by AddObjectActions or parsed from
                            ' the action's parameters, nothing is created.
                            If Me.m_Parameters.ContainsKey("guid") Then
                                Dim objGroupGuid As String = CStr(Me.m_Parameters("guid"))
                                objToReturn = ContainerFactory.GetItem(Of ICreateItemActionService)().InvokeAction(Me.m_Actions.m_BItem, objGroupGuid, Me.m_Info.m_tbDefaultValues, Me.m_Info.m_ActionTextKey, CreateItemScript)
                            End If
                        Case ActionInfo.ActionType.Method
                            ' The "name" parameter names a public, parameterless method on the
                            ' item's runtime type, matched ignoring case. The first match that is
                            ' either copyitem or returns void or Task runs, and then the loop
                            ' ends.
                            If Me.m_Parameters.ContainsKey("name") Then
                                Dim m As String = CStr(Me.m_Parameters("name"))
                                If Not (m = "") Then
                                    Dim method() As System.Reflection.MethodInfo = Me.m_Actions.m_BItem.GetType().GetMethods()
                                    If method.Length > 0 Then
                                        Dim i As Integer
                                        For i = 0 To method.GetUpperBound(0)
                                            Dim itemAdded As Boolean = False
                                            If String.Equals(method(i).Name, m, StringComparison.InvariantCultureIgnoreCase) AndAlso method(i).GetParameters.Length = 0 AndAlso method(i).IsPublic() Then
                                                ' copyitem copies the item with the script, shows
                                                ' the copy and returns it. If that fails, the copy
                                                ' is closed if possible and the exception is
                                                ' rethrown.
                                                If String.Equals(m, "copyitem", StringComparison.InvariantCultureIgnoreCase) Then
                                                    Try
                                                        itemAdded = True
                                                        objToReturn = Me.m_Actions.m_BItem.Copy(CreateItemScript)
                                                        objToReturn.Show()
                                                    Catch
                                                        Try
                                                            objToReturn.Close()
                                                        Catch : End Try
                                                        objToReturn = Nothing
                                                        Throw
                                                    End Try
                                                ElseIf String.Equals(method(i).ReturnType.ToString(), "system.void", StringComparison.InvariantCultureIgnoreCase) OrElse String.Equals(method(i).ReturnType.ToString(), "system.threading.tasks.task", StringComparison.InvariantCultureIgnoreCase) Then

                                                    itemAdded = True
                                                    m_Actions.m_BItem.ActionCallerInfo.ActionHistoryRelevant = (m_Info.m_ActionTextKey <> "")
                                                    Try
                                                        ' A returned Task is not awaited. Only if it faults
                                                        ' is it handed to ExecuteAsInteractiveAsync on the
                                                        ' synchronization context captured here, so the
                                                        ' history row below is written straight away.
                                                        Dim resultTask = TryCast(method(i).Invoke(Me.m_Actions.m_BItem, Nothing), Threading.Tasks.Task)

                                                        If resultTask IsNot Nothing Then
                                                            resultTask.ContinueWith(
                                                                Async Function(faultedTask)
                                                                    Await Me.m_Actions.m_BItem.ExecuteAsInteractiveAsync(
                                                                        Function(interactive As IInteractive) faultedTask,
                                                                        Nothing)
                                                                End Function, System.Threading.CancellationToken.None, TaskContinuationOptions.OnlyOnFaulted, TaskScheduler.FromCurrentSynchronizationContext)
                                                        End If

                                                    Catch ex As System.Reflection.TargetInvocationException When TypeOf ex.InnerException Is BW2CancelledByUserException
                                                        ' A cancel by the user sets the answer to Cancel and
                                                        ' is swallowed. itemAdded stays True, so the history
                                                        ' row is still written.
                                                        Me.m_Actions.m_BItem.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.Cancel
                                                    Catch ex As System.Reflection.TargetInvocationException When TypeOf ex.InnerException Is BW2CancelledException
                                                        Me.m_Actions.m_BItem.ActionCallerInfo.MultiActionAnswer = MessageBoxButton.Cancel
                                                        Throw New BW2ActionInvocationException(Me.m_Info.CurrentCaption,
                                                                                               method(i).Name,
                                                                                               method(i).DeclaringType.FullName,
                                                            ex.InnerException)
                                                    Catch ex As System.Reflection.TargetInvocationException
                                                        If ex.InnerException IsNot Nothing Then
                                                            Nortavex.Diagnostics.Extensions.TraceSourceExtensions.Error1(ts, ex.InnerException, $"Invoke action failed on item [{m_Actions?.m_BItem}]")
                                                        End If
                                                        Throw New BW2ActionInvocationException(Me.m_Info.CurrentCaption,
                                                            method(i).Name,
                                                            method(i).DeclaringType.FullName,
                                                            ex.InnerException)
                                                    End Try
                                                End If
                                            End If
                                            ' A history row is written only for a method that ran,
                                            ' has an action text key, and belongs to a saved item.
                                            If itemAdded AndAlso m_Info.m_ActionTextKey <> "" AndAlso m_Actions.m_BItem.ID <> 0 Then

                                                ' The insert runs in its own transaction. The item
                                                ' ID and session ID are concatenated as numbers, the
                                                ' action key is bound as @1, and the related item ID
                                                ' is used when it is not 0, NULL otherwise. For
                                                ' example, item 42, session 7 and no related item
                                                ' give "VALUES ( 42, 7,@1,NULL)".
                                                Dim sc As New DBScript(m_Actions.m_BItem, True)
                                                sc.AddBeginTransaction()
                                                Dim sql As String = "INSERT INTO tbw2ItemsActions ( ItemAction_Item_ID, ItemAction_Session_ID, ItemAction_ActionGuid, ItemAction_Open_Item_ID ) "
                                                Dim refItemID As String = "NULL"
                                                If m_Actions.m_BItem.ActionCallerInfo.RelatedItemID <> 0 Then
                                                    refItemID = CStr(m_Actions.m_BItem.ActionCallerInfo.RelatedItemID)
                                                End If
                                                sql = sql & "VALUES ( " & m_Actions.m_BItem.ID & ", " & m_Actions.m_BItem.Portal.SessionID & ",@1," & refItemID & ")"
                                                sc.AddSQL(sql, m_Info.m_ActionTextKey)
                                                sc.AddCommitAllTransactionsOnExecute()
                                                sc.Execute()
                                                ' Reloads the host's action history bar so that the
                                                ' new row appears; skipped when there is no host.
                                                m_Actions.m_BItem.Host?.m_ActionHistoryBar.GetItems()
                                            End If
                                            If itemAdded Then Exit For
                                        Next
                                    End If
                                End If
                            End If
                        Case ActionInfo.ActionType.AddAttachment
                            m_Actions.m_BItem.AddAttachment(True)
                            ' siehe module clsPropertyListSel procedure CheckListItemToProperty
                        Case ActionInfo.ActionType.PropertyChange
                            ' A key of the form "PropertyChanged:<property>:<value>" stores the
                            ' value for the lower-cased property name, so the browse placeholder
                            ' below uses it without opening a dialog. For example,
                            ' "PropertyChanged:Folder:17" sets "folder" to "17", which later
                            ' becomes 17.
                            If Not (m_InvokingMenuItem Is Nothing) AndAlso m_InvokingMenuItem.Key.StartsWith("PropertyChanged:") Then
                                Dim mm() As String = Split(m_InvokingMenuItem.Key, ":")
                                m_BrowseValue(mm(1).ToLower(CultureInfo.InvariantCulture)) = mm(2)
                            End If

                            ' set property via modifytest and execute. siehe module clsPropertyListSel procedure CheckListItemToProperty
                            If Me.m_Info.m_tbPropertyValues IsNot Nothing Then
                                ' Each row supplies Name, Null and Value. Rows naming a property
                                ' the item lacks are skipped, and the Null flag sets the value to
                                ' an empty string.
                                If Me.m_Info.m_tbPropertyValues.RowCount > 0 Then
                                    Dim x As Integer = 0
                                    Dim propName As String
                                    Dim propertyValue As Object
                                    Dim cancel As Boolean
                                    Dim dlgResult As MessageBoxButton
                                    Dim names As Hashtable = New Hashtable()
                                    For x = 0 To Me.m_Info.m_tbPropertyValues.RowCount - 1
                                        cancel = False
                                        propName = CStr(Me.m_Info.m_tbPropertyValues.GetValue(x, "Name"))
                                        If Me.m_Actions.m_BItem.Properties.Exists(propName) Then
                                            If CBool(m_Info.m_tbPropertyValues.GetValue(x, "Null")) Then
                                                propertyValue = ""
                                            Else
                                                propertyValue = Me.m_Info.m_tbPropertyValues.GetValue(x, "Value")

                                                ' Bibliothekszuordnung als Standard Aktion - für Emailaktionen
                                                If Me.m_Actions.m_BItem.Properties(propName).BrowseGUID <> "" AndAlso
                                                   String.Equals(CStr(propertyValue), "[{browse}]", StringComparison.InvariantCultureIgnoreCase) Then
                                                    If Me.m_Actions.m_BItem.Properties(propName).DataType = BusinessProperty.BusinessPropertyDataTypeEnum.tID Then
                                                        'Nur für Bibliothekszuordnung
                                                        If m_BrowseValue.ContainsKey(propName.ToLower(CultureInfo.InvariantCulture)) Then
                                                            propertyValue = CLng(m_BrowseValue(propName.ToLower(CultureInfo.InvariantCulture)))
                                                        Else
                                                            Try
                                                                Me.m_Actions.m_BItem.Application.EndHourglass()
                                                                ' Browse Buttons bei DefaultActions
                                                                propertyValue = Me.m_Actions.m_BItem.Browse(Me.m_Actions.m_BItem.Properties(propName).BrowseGUID, CLng(Me.m_Actions.m_BItem.Properties(propName).Value), Me.m_Actions.m_BItem.Properties(propName).GetValidationRuleSQL, "", dlgResult)
                                                            Finally
                                                                Me.m_Actions.m_BItem.Application.Hourglass()
                                                            End Try
                                                            If dlgResult = MessageBoxButton.Cancel Then
                                                                cancel = True
                                                            Else
                                                                m_BrowseValue(propName.ToLower(CultureInfo.InvariantCulture)) = propertyValue
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            If Not cancel Then
                                                ' SetDefaultValue collects into names what needs to
                                                ' run; ExecuteDefaultSQLStatements then runs it all
                                                ' in one call after the loop.
                                                Me.m_Actions.m_BItem.SetDefaultValue(Me.m_Actions.m_BItem.Properties(propName), propertyValue, names)
                                            End If
                                        End If
                                    Next x

                                    If names.Count > 0 Then m_Actions.m_BItem.ExecuteDefaultSQLStatements(names)

                                    ' Appends one ActionHistoryInfo to this item's array in the
                                    ' application's m_ItemsCreatedByAction, growing the array by
                                    ' one slot, or creates the array when the item has no entry
                                    ' yet.
                                    If Not Me.m_Info.m_ActionTextKey = "" Then
                                        Dim a As New ActionHistoryInfo
                                        a.ItemID = Me.m_Actions.m_BItem.ID
                                        a.Key = Me.m_Info.m_ActionTextKey
                                        a.RefHost = Me.m_Actions.m_BItem.Host
                                        a.NoOpenID = True
                                        If Me.m_Actions.m_BItem.Application.m_ItemsCreatedByAction.ContainsKey(Me.m_Actions.m_BItem) Then
                                            Dim tmpActionHistoryInfo() As ActionHistoryInfo
                                            tmpActionHistoryInfo = Me.m_Actions.m_BItem.Application.m_ItemsCreatedByAction(Me.m_Actions.m_BItem)
                                            ReDim Preserve tmpActionHistoryInfo(tmpActionHistoryInfo.GetUpperBound(0) + 1)
                                            tmpActionHistoryInfo(tmpActionHistoryInfo.GetUpperBound(0)) = a
                                            Me.m_Actions.m_BItem.Application.m_ItemsCreatedByAction(Me.m_Actions.m_BItem) = tmpActionHistoryInfo
                                        Else
                                            Me.m_Actions.m_BItem.Application.m_ItemsCreatedByAction.Add(Me.m_Actions.m_BItem, New ActionHistoryInfo() {a})
                                        End If
                                    End If
                                End If
                            End If
                        Case Else
                            ' Any type without its own branch raises ActionInvoked for the holder
                            ' of the ObjectActions to handle.
                            Me.m_Actions.OnActionInvoked(Me)
                    End Select

                    ' With the SaveAfterInvoke bit set, a databound item that is still open is
                    ' saved after the action.
                    If (Me.m_Info.CallableActionMode And CallableActionMode.SaveAfterInvoke) <> 0 AndAlso Not Me.m_Actions.m_BItem Is Nothing AndAlso
                       Not Me.m_Actions.m_BItem.IsClosed AndAlso Me.m_Actions.m_BItem.BusinessObject.Type = Infos.BusinessObjectInfo.ObjectType.Databound Then
                        Me.m_Actions.m_BItem.Save()
                    End If

                    Return objToReturn
                Finally
                    ' The log line is stamped with the end time and carries the milliseconds
                    ' elapsed since t. Any error while logging is swallowed so that it cannot
                    ' replace the action's result.
                    If Portal.LogGetTables Then
                        Try
                            Dim t2 As DateTime = DateTime.Now
                            bc.Trace.LogTiming(Format(t2, "HH:mm:ss.ffff") & title, CInt(t2.Subtract(t).TotalMilliseconds))
                        Catch
                        End Try
                    End If
                End Try
            End Function

            ''' <summary>
            ''' These properties return the stored ActionInfo fields directly, not the translated
            ''' Current* values used for menu captions.
            ''' </summary>
            Public ReadOnly Property Key() As String
                <DebuggerStepThrough()>
                Get
                    Return Me.m_Info.m_Key
                End Get
            End Property

            Public ReadOnly Property CaptionKey() As String
                <DebuggerStepThrough()>
                Get
                    Return Me.m_Info.m_CaptionKey
                End Get
            End Property

            Public ReadOnly Property PictureID() As String
                <DebuggerStepThrough()>
                Get
                    Return Me.m_Info.m_PictureID
                End Get
            End Property

            Public ReadOnly Property Type() As ActionInfo.ActionType
                <DebuggerStepThrough()>
                Get
                    Return Me.m_Info.m_Type
                End Get

            End Property

        End Class

    End Class
End Namespace
