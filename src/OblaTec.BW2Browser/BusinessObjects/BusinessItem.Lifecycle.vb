' Builds, shows, hides and tears down a business item. Construction runs through CreatingItem,
' which loads property definitions and seeds system properties. It then fills values from a copy
' table, or from the request through FillFromRequest and FillAutoNumbers, attaches extenders,
' applies hook defaults and builds menus, then raises Creating and OnCreate and runs the default
' SQL it collected. The display methods wrap the item in a BW2Form and keep its MainHost in
' m_Host; a non-null m_Host means the item is shown, so further Show or ShowDialog calls do
' nothing until Hide clears it. Dispose drops references but can keep the ReturnValue and Button
' properties, or the whole property set while a dialog is showing.
Imports OblaTec.BW2Browser.DBAccess
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports System.IO
Imports OblaTec.BW2Browser.Codes
Imports OblaTec.BW2Global.StringManipulator
Imports System.Globalization
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.CustomTypes
Imports OblaTec.BW2Browser.Networking
Imports System.Xml
Imports OblaTec.BW2Browser.Actions
Imports System.Collections.Concurrent
Imports OblaTec.BW2Global.Communication
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Nortavex.ObjectModel
Imports Nortavex.Shared
Imports Nortavex.Shared.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports Newtonsoft.Json

Namespace BusinessObjects

    Partial Public Class BusinessItem
        Implements IDisposable, IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider

        ''' <summary>
        ''' Non-blocking display; it does nothing while a host exists, and if BW2Form yields no
        ''' MainHost it only logs and returns, so VisibleChanged is not raised. SetLayout runs
        ''' before ShowForm so the form is laid out before it appears.
        ''' </summary>
        Public Overloads Sub Show(ByVal shownAction As Action(Of Object))
            If m_Host Is Nothing Then
                AssertLeaseObject()
                Dim fx As BW2Form = New BW2Form(Me)
                m_Host = fx.MainHost
                If m_Host Is Nothing Then
                    Me.Portal.Trace.Log("m_Host is null", Me)
                    Return
                End If

                SetLayout()
                DirectCast(m_Host, ExtendedFormHost).ShowForm(False, shownAction)

                RaiseEvent VisibleChanged(True)
            End If
        End Sub

        ''' <summary>
        ''' Dialog display that restores the layout from a serialized stream instead of calling
        ''' SetLayout. On failure it closes the reader and stream, traces the error and throws a new
        ''' generic exception. Closing the BinaryReader on success also closes the underlying
        ''' MemoryStream. VisibleChanged is raised before the blocking ShowForm(True), and the value
        ''' returned is whatever m_DialogResult holds when ShowForm comes back.
        ''' </summary>
        Friend Function ShowDialog(ByVal ms As System.IO.MemoryStream) As BW2DialogResult
            If m_Host Is Nothing Then
                Dim fx As BW2Form = New BW2Form(Me)
                m_Host = fx.MainHost
                Dim br As BinaryReader = New BinaryReader(ms)
                Try
                    m_Host.SetLayout(br)
                Catch ex As Exception
                    br.Close()
                    ms.Close()
                    Me.Portal.m_Trace.BW2Trace(ex, Me)
                    Throw New Exception("unable to set layout !")
                End Try
                br.Close()
                CallOnLayoutComplete()
                RaiseEvent VisibleChanged(True)
                DirectCast(m_Host, ExtendedFormHost).ShowForm(True)
                Return m_DialogResult
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Ouvre la fenetre en mode dialogue bloquant
        ''' </summary>
        ''' <returns>Reultat de la boite de dialogue</returns>
        Public Function ShowDialog() As BW2DialogResult
            ' Passes RestHidden as False so the dialog is actually shown.
            Return ShowDialog(False, Nothing)
        End Function
        ''' <summary>
        ''' Ouvre la fenetre en mode dialogue bloquant
        ''' </summary>
        ''' <returns>Reultat de la boite de dialogue</returns>
        Public Function ShowDialog(ByVal shownAction As Action(Of Object)) As BW2DialogResult
            Return ShowDialog(False, shownAction)
        End Function

        ''' <summary>
        ''' With RestHidden True the host and layout are prepared but the form stays hidden until
        ''' AwakeHidden.
        ''' </summary>
        Friend Function ShowDialog(ByVal RestHidden As Boolean) As BW2DialogResult
            Return ShowDialog(RestHidden, Nothing)
        End Function
        ''' <summary>
        ''' Core dialog routine. It returns Nothing when a host already exists or BW2Form yields no
        ''' MainHost. When RestHidden is True it returns m_DialogResult at once, without showing
        ''' anything. This path raises no VisibleChanged event.
        ''' </summary>
        Friend Function ShowDialog(ByVal RestHidden As Boolean, ByVal shownAction As Action(Of Object)) As BW2DialogResult
            If m_Host Is Nothing Then
                AssertLeaseObject()

                Dim fx As BW2Form = New BW2Form(Me)
                m_Host = fx.MainHost
                If m_Host Is Nothing Then
                    Me.Portal.Trace.Log("m_Host is null", Me)
                    Return Nothing
                End If

                SetLayout()
                If Not RestHidden Then
                    DirectCast(m_Host, ExtendedFormHost).ShowForm(True, shownAction)
                End If

                Return m_DialogResult
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' The setter stores the result and then calls Hide, so assigning a result ends the dialog
        ''' and ShowDialog returns the stored value.
        ''' </summary>
        Public Property DialogResult() As BW2DialogResult
            Get
                Return m_DialogResult
            End Get
            Set(ByVal Value As BW2DialogResult)
                m_DialogResult = Value
                Hide()
            End Set
        End Property

        ''' <summary>
        ''' Precondition: m_Host must still exist, as it does after ShowDialog(True, ...) and before
        ''' Hide; otherwise the call fails on a null host.
        ''' </summary>
        Friend Sub AwakeHidden(ByVal Dialog As Boolean)
            DirectCast(m_Host, ExtendedFormHost).ShowForm(Dialog)
        End Sub

        ''' <summary>
        ''' Cache la forme
        ''' </summary>
        Public Sub Hide() Implements IControlDataProvider.Hide
            ' m_Hiding stays True across HideForm and the VisibleChanged handlers, so code they
            ' reach can tell a hide is in progress. Clearing m_Host lets the item be shown again,
            ' and the release uses the business object's ID.
            If m_Host IsNot Nothing Then
                m_Hiding = True
                m_Host.HideForm()
                RaiseEvent VisibleChanged(False)
                m_Host = Nothing
                m_Hiding = False
                ClientLicenseChecker.Instance.ReleaseObject(BusinessObject.ID)
            End If
        End Sub

        ''' <summary>
        ''' Starts True and is only changed through the Activation property.
        ''' </summary>
        Private m_activation As Boolean = True
        ''' <summary>
        ''' Indique si une Transaction est en cours ou pas.
        ''' Permet de savoir si on est en cours d'automatisation.
        ''' </summary>
        Public Property Activation() As Boolean
            Get
                Return m_activation
            End Get
            Set(ByVal value As Boolean)
                m_activation = value
            End Set
        End Property

        ''' <summary>
        ''' The parameterless constructor only checks that BusinessItemConstructor.Info is set and
        ''' throws otherwise; it does not run CreatingItem itself.
        ''' </summary>
        Public Sub New()
            If BusinessItemConstructor.Info Is Nothing Then
                Throw New ArgumentException("BusinessItems must not be allocated directly.")
            End If
        End Sub

        ''' <summary>
        ''' Raised by CreatingItem once properties, extenders and menus exist, before OnCreate.
        ''' </summary>
        Protected Event Creating As CreatingEventHandler

        ''' <summary>
        ''' The base version raises the global "OnCreate" event with no arguments, so an override
        ''' that skips it suppresses that event.
        ''' </summary>
        Protected Overridable Sub OnCreate()
            RaiseBW2GlobalEvent("OnCreate", New Object() {})
        End Sub

        ''' <summary>
        ''' CreatingItem calls this overload with the request; by default it ignores the context and
        ''' forwards to OnCreate().
        ''' </summary>
        Protected Overridable Sub OnCreate(ByVal context As IBusinessItemConstructionContext)
            OnCreate()
        End Sub

        ''' <summary>
        ''' Hook for subclasses to add entries keyed by a BusinessProperty or a property name.
        ''' CreatingItem assigns each entry through SetPropValue, then passes the same table to
        ''' ExecuteDefaultSQLStatements if it is not empty.
        ''' </summary>
        Protected Overridable Sub OnFillDefaultValues(ByVal props As Hashtable)
        End Sub

        ''' <summary>
        ''' Called only through CallOnDispose, not by Dispose.
        ''' </summary>
        Protected Overridable Sub OnDispose()
        End Sub

        ''' <summary>
        ''' Freezes the identity so UniqueId stops recomputing it.
        ''' </summary>
        Private Sub SaveUniqueId()
            m_UniqueId = GetUniqueId()
        End Sub

        Public ReadOnly Property IsJustCreated() As Boolean
            Get
                Return m_IsJustCreated
            End Get
        End Property

        ''' <summary>
        ''' Returns the cached identity once SaveUniqueId or Dispose has stored one. Until then it
        ''' is rebuilt on every call, so changes to m_ID or the GUID show through.
        ''' </summary>
        <CLSCompliant(False)>
        Public ReadOnly Property UniqueId() As ItemUniqueId Implements IControlDataProvider.UniqueId
            Get
                If m_UniqueId.HasValue Then
                    Return m_UniqueId.Value
                Else
                    Return GetUniqueId()
                End If
            End Get
        End Property

        ''' <summary>
        ''' Needs BusinessObject to be set, so it must run before Dispose clears the business object
        ''' info.
        ''' </summary>
        Private Function GetUniqueId() As ItemUniqueId
            Return New ItemUniqueId(m_ID, BusinessObject.ID, m_GUID)
        End Function

        ''' <summary>
        ''' Full construction path for subclasses.
        ''' </summary>
        Protected Sub New(ByVal BIRequest As BusinessItemConstructor)
            CreatingItem(BIRequest)
        End Sub

        ''' <summary>
        ''' Inverse of m_NoDispose; setting it False turns Dispose into a no-op.
        ''' </summary>
        Public Property AutoDispose() As Boolean
            Get
                Return Not m_NoDispose
            End Get
            Set(ByVal value As Boolean)
                m_NoDispose = Not value
            End Set
        End Property

        ''' <summary>
        ''' Extenders get OnDispose before the item's own override.
        ''' </summary>
        Friend Sub CallOnDispose()
            InvokeItemExtenderMethod("OnDispose", New Object() {})
            OnDispose()
        End Sub

        Friend Sub Dispose()
            ' Items marked with AutoDispose False are left intact.
            If m_NoDispose Then
                Return
            End If
            ' From here any failing statement is skipped and the next one runs, so teardown
            ' continues even when a member is already gone.
            On Error Resume Next
            ' Caches the identity while the business object info is still available, because it is
            ' cleared further down; UniqueId then stays readable after disposal.
            If Not m_UniqueId.HasValue AndAlso BusinessObject IsNot Nothing Then
                m_UniqueId = GetUniqueId()
            End If
            ' m_App is cleared below, so a second call returns here; so does an item that never
            ' received an application.
            If m_App Is Nothing Then
                Return
            End If
            Dim keptProps As BusinessProperties = Nothing
            If m_Extenders IsNot Nothing Then
                For Each ext As BusinessItemExtender In m_Extenders
                    ext.Dispose()
                Next
                m_Extenders.Clear()
                m_Extenders = Nothing
            End If
            ' Removes the item from the application's list of items created by an action.
            m_App.m_ItemsCreatedByAction.Remove(Me)
            If m_itemlockedby_ht IsNot Nothing Then
                m_itemlockedby_ht.Clear()
                m_itemlockedby_ht = Nothing
            End If
            ' ReturnValue and Button are copied into a fresh property set through
            ' OverrideReadOnly, so callers can still read them after disposal.
            If m_Properties.Exists("ReturnValue") OrElse m_Properties.Exists("Button") Then
                keptProps = New BusinessProperties(m_Portal, Me)
                If m_Properties.Exists("ReturnValue") Then
                    Dim returnProp As BusinessProperty = m_Properties("ReturnValue")
                    keptProps.Add(returnProp.Name, returnProp.DataType, True, Infos.PropertyInfo.ContentType.ctNormal, 0).OverrideReadOnly(returnProp.Value)
                End If
                If m_Properties.Exists("Button") Then
                    Dim buttonProp As BusinessProperty = m_Properties("Button")
                    keptProps.Add(buttonProp.Name, buttonProp.DataType, True, Infos.PropertyInfo.ContentType.ctNormal, 0).OverrideReadOnly(buttonProp.Value)
                End If
            End If
            m_ClassGUID = ""
            m_Actions.Dispose()
            m_Actions = Nothing
            m_App = Nothing
            Array.Clear(m_Attachments, 0, m_Attachments.Length)
            m_Attachments = Nothing
            m_AttachmentsColl.Dispose()
            m_AttachmentsColl = Nothing
            m_BackGroundEditItem = Nothing
            m_BusinessObjectInfo = Nothing
            m_BusinessSolutionInfo = Nothing
            m_AssignedBusinessSolutionInfo = Nothing
            m_InvalidDefinition = True
            m_Menus.Dispose()
            m_Menus = Nothing
            m_MetaParent = Nothing
            m_OnSaveDBScripts.Clear()
            m_OnSaveDBScripts = Nothing
            m_Parent = Nothing
            m_Portal = Nothing
            ' While the host is showing as a dialog, the full property set stays in place for the
            ' open form and keptProps is discarded. Otherwise the set is replaced by keptProps,
            ' which is Nothing when neither property existed.
            If m_Host Is Nothing OrElse Not m_Host.ShowingAsDialog Then
                m_Properties.Dispose()
                m_Properties = keptProps
            End If
            m_StreamProps.Clear()
            m_StreamProps = Nothing
            m_Triggers.Dispose()
            m_Triggers = Nothing
            m_UserSettings = Nothing
            m_Host = Nothing
        End Sub

        ''' <summary>
        ''' Routes the interface call to the Friend Dispose, so Using blocks also respect
        ''' AutoDispose.
        ''' </summary>
        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Me.Dispose()
        End Sub

        ''' <summary>
        ''' Orchestrates construction; the order matters because later steps read the property set
        ''' and the business object info set earlier.
        ''' </summary>
        Friend Sub CreatingItem(ByVal BIRequest As BusinessItemConstructor)
            ' Collects default-value SQL from LoadProperties and FillFromRequest; it is later
            ' cleared and reused for hook defaults and action defaults.
            Dim htSQLs As New Hashtable()
            Try
                If BIRequest IsNot Nothing AndAlso BIRequest.Portal IsNot Nothing Then
                    m_App = BIRequest.m_Portal.Application
                    m_Portal = BIRequest.m_Portal
                End If
                m_CreatingWithoutSubrequests = BIRequest.m_CreatingWithoutSubrequests
                ' A LoginItem skips all definition loading and gets an empty property set with no
                ' portal.
                If Not TypeOf Me Is LoginItem Then
                    If BIRequest Is Nothing Then
                        Throw New ArgumentException()
                    End If
                    ' The request's save script is queued for when the item is saved.
                    If BIRequest.m_dbs IsNot Nothing Then
                        m_OnSaveDBScripts.Add(BIRequest.m_dbs)
                    End If
                    m_Portal = BIRequest.m_Portal
                    m_Properties = New BusinessProperties(BIRequest.Portal, Me)
                    m_Actions = New ObjectActions(Me)
                    m_GUID = BIRequest.m_GUID
                    m_ClassGUID = BIRequest.m_ClassGUID
                    ' Items are silent whenever the application is not interactive.
                    m_Silent = Not m_App.Interactive
                    m_Parent = BIRequest.Parent
                    m_Locked = BIRequest.m_Locked
                    m_WrongClass = BIRequest.m_WrongClass
                    ' The lock table moves to the item, and the request's reference is cleared so
                    ' the request no longer holds it.
                    m_itemlockedby_ht = BIRequest.m_ItemLockedBy_ht
                    BIRequest.m_ItemLockedBy_ht = Nothing
                    SetBOInfo(BIRequest.m_BInfo)
                    ' User settings are fetched and read per business object GUID.
                    If HasSettings Then
                        m_UserSettings = Me.Portal.User.GetSetting(m_BusinessObjectInfo.GUID)
                        m_UserSettings.Read()
                    End If
                    m_Reserved = BIRequest.m_Reserved
                    ' Pessimistic locking reserves the item unless it is locked or read-only.
                    ' Example: Pessimistic, m_Locked False and m_ReadOnly False give m_Reserved
                    ' True even when the request said False; a read-only request keeps the
                    ' request's value.
                    If m_BusinessObjectInfo.LockMethod = Infos.BusinessObjectInfo.ItemLockMethod.Pessimistic AndAlso Not m_Locked AndAlso Not BIRequest.m_ReadOnly Then
                        m_Reserved = True
                    End If
                    m_ReadOnly = BIRequest.m_ReadOnly
                    ' Keeps the read-only state as requested.
                    m_RealReadOnly = m_ReadOnly
                    ' System item properties are added before the object's own definitions are
                    ' loaded.
                    Addtbw2ItemsProperties()
                    ' The flag is True only for a new item that is not copied from a table.
                    LoadProperties(m_BusinessObjectInfo.PropertyInfos, BIRequest.m_Create AndAlso BIRequest.m_CopyTable Is Nothing, htSQLs, "")
                    ' Databound objects stamp the object ID into every BOID property and give
                    ' browse properties without a default the portal's stored default. Each write
                    ' sets m_OnFill around OverrideReadOnly and resets m_OldValue and m_Changed,
                    ' so it does not count as a user change.
                    If BusinessObject.Type = Infos.BusinessObjectInfo.ObjectType.Databound Then
                        Dim prop As BusinessProperty
                        For i As Integer = 0 To BusinessObject.PropertyInfos.Count - 1
                            prop = Properties(BusinessObject.PropertyInfos(i).m_Name)
                            If prop.m_Info.m_PropertyType = Infos.PropertyInfo.PropertyTypeEnum.BOID Then
                                prop.m_OnFill = True
                                prop.OverrideReadOnly(m_BusinessObjectInfo.ID)
                                prop.m_OnFill = False
                                prop.m_OldValue = m_BusinessObjectInfo.ID
                                prop.m_Changed = False
                            ElseIf prop.BrowseGUID <> "" AndAlso prop.m_Info.m_Default = "" Then
                                ' A stored default of 0 means none, and the property keeps its
                                ' loaded value.
                                Dim defaultValue As Long = m_Portal.ItemDefaultValues.GetItemDefaultValue(prop.BrowseGUID.ToLower(CultureInfo.InvariantCulture))
                                If defaultValue <> 0L Then
                                    prop.m_OnFill = True
                                    prop.OverrideReadOnly(defaultValue)
                                    prop.m_OnFill = False
                                    prop.m_OldValue = defaultValue
                                    prop.m_Changed = False
                                End If
                            End If
                        Next
                    Else
                        ' Non-databound objects carry the object ID only in Item_BOID.
                        Dim boidProp As BusinessProperty = Properties("Item_BOID")
                        boidProp.m_OnFill = True
                        boidProp.OverrideReadOnly(m_BusinessObjectInfo.ID)
                        boidProp.m_OnFill = False
                        boidProp.m_OldValue = m_BusinessObjectInfo.ID
                        boidProp.m_Changed = False
                    End If
                    LoadProperties(m_BusinessObjectInfo.StreamPropertyInfos, BIRequest.m_Create AndAlso BIRequest.m_CopyTable Is Nothing, htSQLs, "")
                    ' Calculated properties take the inverted flag, True for existing items, and
                    ' are loaded under the "CalculatedProperties" group.
                    LoadProperties(m_BusinessObjectInfo.CalculatedPropertyInfos, Not BIRequest.m_Create, htSQLs, "CalculatedProperties")
                    UpdateSynchronizedProperties()
                    ' A new item records the creating session as its original, old and unchanged
                    ' value.
                    If BIRequest.m_Create Then
                        Properties("Item_Creation_Session_ID").m_OnFill = True
                        Properties("Item_Creation_Session_ID").OverrideReadOnly(Me.Portal.SessionID)
                        Properties("Item_Creation_Session_ID").m_Changed = False
                        Properties("Item_Creation_Session_ID").m_OriginalValue = Me.Portal.SessionID
                        Properties("Item_Creation_Session_ID").m_OldValue = Me.Portal.SessionID
                        Properties("Item_Creation_Session_ID").m_OnFill = False
                    End If
                    ' Copy path: for an existing item the case-insensitive "item_id" entry in the
                    ' request values sets m_ID and Item_ID before row 0 of the copy table is
                    ' applied.
                    If BIRequest.m_CopyTable IsNot Nothing Then
                        If Not BIRequest.m_Create Then
                            For i As Integer = 0 To BIRequest.m_Values.GetUpperBound(0)
                                If String.Equals(BIRequest.m_Values(i).Name, "item_id", StringComparison.InvariantCultureIgnoreCase) Then
                                    m_ID = CLng(BIRequest.m_Values(i).Value)
                                    Properties("Item_ID").m_OnFill = True
                                    Properties("Item_ID").OverrideReadOnly(m_ID)
                                    Properties("Item_ID").m_OnFill = False
                                    Exit For
                                End If
                            Next
                        End If
                        FillFromTable(BIRequest.m_CopyTable, 0)
                    Else
                        ' Request path: after filling, m_ID is read back from Item_ID and
                        ' Item_Guid is forced to the request's GUID.
                        FillFromRequest(BIRequest, htSQLs)
                        If m_Properties.Exists("Item_ID") Then
                            m_ID = CLng(m_Properties("Item_ID").Value)
                        End If
                        If m_Properties.Exists("Item_Guid") Then
                            Dim guidProp As BusinessProperty = m_Properties("Item_Guid")
                            guidProp.m_OnFill = True
                            guidProp.OverrideReadOnly(m_GUID)
                            guidProp.m_OnFill = False
                        End If
                    End If
                    ' Triggers are created only after all values are loaded.
                    m_Triggers = New Triggers(Me)
                Else
                    m_Properties = New BusinessProperties(Nothing, Me)
                End If
                ' Extenders are attached after loading, so their OnFillDefaultValues sees the
                ' complete property set.
                If Not TypeOf Me Is LoginItem Then
                    BusinessItems.AddItemExtenders(Me)
                End If
                If Not TypeOf Me Is LoginItem Then
                    ' Hook defaults are applied without raising; keys that are neither a property
                    ' nor a string are ignored.
                    Try
                        htSQLs.Clear()
                        OnFillDefaultValues(htSQLs)
                        InvokeItemExtenderMethod("OnFillDefaultValues", New Object() {htSQLs})
                        Dim entry As DictionaryEntry
                        For Each entry In htSQLs
                            If TypeOf entry.Key Is BusinessProperty Then
                                SetPropValue(DirectCast(entry.Key, BusinessProperty), entry.Value, False)
                            ElseIf TypeOf entry.Key Is String Then
                                SetPropValue(Properties(CStr(entry.Key)), entry.Value, False)
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End If
                ' Makes every value set during construction the unchanged baseline.
                MarkAsUnchanged()
                ' Trigger conditions are checked only for a fresh item that is not copied from a
                ' table.
                If BIRequest.m_CopyTable Is Nothing AndAlso BIRequest.m_Create Then
                    m_Triggers.CheckConditions()
                End If
                ' The "Item" menu gets the click, extra-button and autocomplete handlers; a Save
                ' entry is added only when the object maps to tables.
                m_Menus = New Tools.Menus(Me, Not TypeOf Me Is LoginItem)
                AddHandler m_Menus("Item").OnClick, AddressOf MenusClickHandler
                AddHandler m_Menus("Item").OnAdditionalButtonClicked, AddressOf MenusAdditionalButtonClicked
                AddHandler m_Menus("Item").OnMenuItemAutoComplete, AddressOf MenuItemAutoComplete
                If Not TypeOf Me Is LoginItem Then
                    m_Portal.TextElements.GetSQLReplacements(Me)
                    If BusinessObject.Tables <> "" Then
                        Menus.Add("Save", "SaveItem", "Disk", "TTTSaveItem")
                    End If
                End If
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
                Throw
            End Try
            ' A security exception from Creating closes the item and propagates. Any other
            ' exception closes it too but is swallowed, and construction goes on to OnCreate.
            Try
                RaiseEvent Creating()
            Catch ex As BW2SecurityException
                Try
                    Close()
                Catch
                End Try
                Throw
            Catch ex As Exception
                Try
                    Close()
                Catch
                End Try
            End Try
            ' OnCreate runs before the extenders' OnCreate. Security exceptions propagate
            ' untraced, and others are traced and rethrown.
            Try
                OnCreate(BIRequest)
                InvokeItemExtenderMethod("OnCreate", New Object() {})
            Catch ex As BW2SecurityException
                Throw
            Catch ex As Exception
                m_Portal.Trace.BW2Trace(ex, Me)
                Throw
            End Try
            ' Initialization ends before the collected default SQL runs.
            m_Initializing = False
            If htSQLs.Count > 0 Then
                ExecuteDefaultSQLStatements(htSQLs, False)
            End If
            htSQLs.Clear()
            ' Action defaults reuse the cleared table, and their SQL runs as a second batch.
            If BIRequest.m_ActionDefaultValues IsNot Nothing Then
                SetActionDefaults(BIRequest.m_ActionDefaultValues, htSQLs)
            End If
            If htSQLs.Count > 0 Then
                ExecuteDefaultSQLStatements(htSQLs, False)
            End If
        End Sub

        ''' <summary>
        ''' Passes each property to Synchronize once, after all definitions are loaded.
        ''' </summary>
        Private Sub UpdateSynchronizedProperties()
            Dim prop As BusinessProperty
            For Each prop In m_Properties.GetProperties()
                m_Properties.Synchronize(prop)
            Next
        End Sub

        ''' <summary>
        ''' Applies request autonumbers to properties numbered on create. The key is lowercased with
        ''' the invariant culture and trimmed, so " InvNo " matches "invno".
        ''' </summary>
        Private Sub FillAutoNumbers(ByVal BIRequest As BusinessItemConstructor)
            Dim entry As DictionaryEntry
            Dim prop As BusinessProperty
            For Each entry In m_Properties
                prop = DirectCast(entry.Value, BusinessProperty)
                If prop.m_Info.m_AutoNumber = Infos.PropertyInfo.AutoNumberType.OnCreate AndAlso prop.m_Info.m_AutoNumberKey <> "" AndAlso BIRequest.m_AutoNumbers.ContainsKey(prop.m_Info.m_AutoNumberKey.ToLower(CultureInfo.InvariantCulture).Trim()) Then
                    prop.m_OnFill = True
                    Try
                        ' A value that cannot be assigned is ignored; the original and old values
                        ' then mirror whatever the property holds.
                        prop.OverrideReadOnly(BIRequest.m_AutoNumbers(prop.m_Info.m_AutoNumberKey.ToLower(CultureInfo.InvariantCulture).Trim()))
                    Catch ex As Exception
                    End Try
                    prop.m_OriginalValue = prop.m_Value
                    prop.m_OldValue = prop.m_Value
                    prop.m_OnFill = False
                End If
            Next
        End Sub

        ''' <summary>
        ''' Copies request values into properties, then attachments, user-defined properties and
        ''' autonumbers.
        ''' </summary>
        Private Sub FillFromRequest(ByVal BIRequest As BusinessItemConstructor, ByVal HTSQLs As Hashtable)
            Dim prop As BusinessProperty
            If BIRequest.m_Values IsNot Nothing AndAlso BIRequest.m_Values.Length > 0 Then
                For i As Integer = 0 To BIRequest.m_Values.GetUpperBound(0)
                    ' Entries with empty names are skipped, and values for unknown non-sql_ names
                    ' are ignored.
                    If BIRequest.m_Values(i).Name <> "" Then
                        ' "sql_" entries without a matching property get one created on the fly,
                        ' typed from the request's datatype.
                        If BIRequest.m_Values(i).Name.StartsWith("sql_", StringComparison.InvariantCultureIgnoreCase) AndAlso Not m_Properties.Exists(BIRequest.m_Values(i).Name) Then
                            m_Properties.Add(BIRequest.m_Values(i).Name, BusinessProperties.GetPropertyDatatype(BIRequest.m_Values(i).Datatype), True, Infos.PropertyInfo.ContentType.ctNormal, 0)
                        End If
                        ' "stream_stream" entries go to the matching stream property, looked up by
                        ' lowercase name, and only non-empty byte arrays are applied.
                        If BIRequest.m_Values(i).Name.StartsWith("stream_stream", StringComparison.InvariantCultureIgnoreCase) Then
                            If m_StreamProps.ContainsKey(BIRequest.m_Values(i).Name.ToLower(CultureInfo.InvariantCulture)) Then
                                Dim bytes As Byte() = DirectCast(BIRequest.m_Values(i).Value, Byte())
                                If bytes IsNot Nothing AndAlso bytes.Length > 0 Then
                                    DirectCast(m_StreamProps(BIRequest.m_Values(i).Name.ToLower(CultureInfo.InvariantCulture)), BusinessStreamProperties).SetBytes(bytes)
                                End If
                            End If
                        ElseIf m_Properties.Exists(BIRequest.m_Values(i).Name) Then
                            prop = m_Properties(BIRequest.m_Values(i).Name)
                            prop.m_OnFill = True
                            Try
                                prop.OverrideReadOnly(BIRequest.m_Values(i).Value)
                            Catch ex As Exception
                            End Try
                            ' Original and old values are set to the filled value, so a filled
                            ' property does not read as changed.
                            prop.m_OriginalValue = prop.m_Value
                            prop.m_OldValue = prop.m_Value
                            prop.m_OnFill = False
                        End If
                    End If
                Next
            End If
            ' With no attachments in the request, an empty array is used before the attachment
            ' table is filled.
            If BIRequest.m_Attachments IsNot Nothing Then
                m_Attachments = BIRequest.m_Attachments
            Else
                m_Attachments = New AttachmentStruct() {}
            End If
            m_AttachmentsColl.FillHashtable()
            ' For each definition set, the stored user values are read from the
            ' ItemPropertyStream_Values bytes, or an empty table when there are none. Definitions
            ' not yet present become saveable properties mapped to that stream field, and matching
            ' columns are then filled from row 0.
            If BIRequest.m_UserPropDefs IsNot Nothing AndAlso BIRequest.m_UserPropDefs.Length > 0 Then
                For i As Integer = 0 To BIRequest.m_UserPropDefs.GetUpperBound(0)
                    Dim streamBytes As Byte() = DirectCast(m_Properties("ItemPropertyStream_Values").Value, Byte())
                    Dim tbl As Tools.Table
                    If streamBytes Is Nothing OrElse streamBytes.Length = 0 Then
                        tbl = New Tools.Table()
                    Else
                        tbl = BusinessStreamProperties.GetTable(streamBytes)
                    End If
                    If BIRequest.m_UserPropDefs(i).tb IsNot Nothing Then
                        Dim userInfos As New PropertyInfos()
                        userInfos.ReadFromTable(BIRequest.m_UserPropDefs(i).tb)
                        Dim j As Integer
                        For j = 0 To userInfos.Count - 1
                            If Not m_Properties.Exists(userInfos(j).m_Name) Then
                                userInfos(j).m_Table = "tbw2ItemsPropertyStreams"
                                userInfos(j).m_Field = "ItemPropertyStream_Values"
                                With m_Properties.Add(userInfos(j))
                                    .m_AddedByCode = False
                                    .MustNotSave = False
                                End With
                            End If
                        Next
                        For j = 0 To tbl.Columns.Count - 1
                            If userInfos.KeyExists(tbl.Columns.Column(j).Name) Then
                                prop = m_Properties(tbl.Columns.Column(j).Name)
                                prop.m_OnFill = True
                                Try
                                    prop.OverrideReadOnly(tbl.GetValue(0, j))
                                Catch ex As Exception
                                End Try
                                prop.m_OriginalValue = tbl.GetValue(0, j)
                                prop.m_OldValue = tbl.GetValue(0, j)
                                prop.m_OnFill = False
                            End If
                        Next
                    End If
                Next
            End If
            ' Autonumbers are applied last, so they override values that came with the request.
            FillAutoNumbers(BIRequest)
        End Sub

    End Class

End Namespace
