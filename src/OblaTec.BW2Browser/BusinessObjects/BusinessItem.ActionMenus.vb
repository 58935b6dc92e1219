' Partial BusinessItem code for caption-based dialogs, exception tracing, icon lookup and the
' Actions menu. The dialog helpers turn caption keys into text, use the business object's caption
' as the default title, and hand the call to the Application. Menu events are passed through
' Application.Invoke to private Invoked methods, which deactivate the host chain and then call
' overridable hooks. AddActions builds the Actions menu and the m_Actions collection on demand.
' ActionsMenuButtonMenuItemClicked and InvokeAction use them, and the shared OnAddActionsMenu adds
' a developer submenu to shared action menus.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools

Namespace BusinessObjects
Partial Public Class BusinessItem
    Implements IDisposable, IntelliSensePropertyProvider, IProgressBarProvider, IControlDataProvider


    Public Event FillToolBar As FillToolBarEventHandler

    Public Event BeforeCheckSave As BeforeCheckSaveEventHandler


    ''' <summary>
    ''' Resolves PromptKey and TitleKey through GetCaptionByKey. When TitleKey keeps its default
    ''' "Prime" and the business object's caption key has a caption, that key is used instead, so an
    ''' unchanged call is titled with the object's caption. Returns whatever Application.InputBox
    ''' returns, and UsePasswordChar is passed straight through.
    ''' </summary>
    Public Overloads Function InputBox(PromptKey As String, Optional TitleKey As String = "Prime", Optional PictureKey As String = "msgbox2", Optional DefaultResponse As String = "", Optional ReplaceTable As IDictionary = Nothing, Optional UsePasswordChar As Boolean = False) As String

        Dim Prompt As String = GetCaptionByKey(PromptKey)

        If TitleKey = "Prime" AndAlso CaptionExists(BusinessObject.m_CaptionKey) Then
            TitleKey = BusinessObject.m_CaptionKey
        End If

        Dim Title As String = GetCaptionByKey(TitleKey)
        Return Application.InputBox(Me, Prompt, Title, PictureKey, DefaultResponse, ReplaceTable, UsePasswordChar)
    End Function

    ''' <summary>
    ''' Follows the same title rule as InputBox but delegates to Application.InputTextBox, and
    ''' offers no password option.
    ''' </summary>
    Public Overloads Function InputTextBox(PromptKey As String, Optional TitleKey As String = "Prime", Optional PictureKey As String = "msgbox2", Optional DefaultResponse As String = "", Optional ReplaceTable As IDictionary = Nothing) As String

        Dim Prompt As String = GetCaptionByKey(PromptKey)

        If TitleKey = "Prime" AndAlso CaptionExists(BusinessObject.m_CaptionKey) Then
            TitleKey = BusinessObject.m_CaptionKey
        End If

        Dim Title As String = GetCaptionByKey(TitleKey)
        Return Application.InputTextBox(Me, Prompt, Title, PictureKey, DefaultResponse, ReplaceTable)
    End Function


    ''' <summary>
    ''' ButtonCaptionKeys is a semicolon-separated list of caption keys. Each key is translated in
    ''' place and the results are rejoined with semicolons before the call, so "Yes;Later" becomes
    ''' the two translated captions joined by ";". An empty string skips this step and passes the
    ''' empty string on.
    ''' </summary>
    <Obsolete("You need to use IInteractive component from the ContainerFactory or some extensions from the BusinessItemExtensions class")>
    Public Overloads Function MsgBox(PromptKey As String, Optional TitleKey As String = "Prime", Optional Style As MessageBoxStyle = MessageBoxStyle.Exclamation, Optional Buttons As MessageBoxButtonStyle = MessageBoxButtonStyle.OKOnly, Optional ByVal ReplaceTable As IDictionary = Nothing, Optional ByVal ButtonCaptionKeys As String = "") As MessageBoxButton


        Dim Prompt As String = GetCaptionByKey(PromptKey)

        If TitleKey = "Prime" AndAlso CaptionExists(BusinessObject.m_CaptionKey) Then
            TitleKey = BusinessObject.m_CaptionKey
        End If

        Dim Title As String = GetCaptionByKey(TitleKey)

        Dim ButtonCaptions() As String = Nothing

        If ButtonCaptionKeys <> "" Then
            ButtonCaptions = Split(ButtonCaptionKeys, ";")
            For i As Integer = 0 To ButtonCaptions.GetUpperBound(0)
                ButtonCaptions(i) = GetCaptionByKey(ButtonCaptions(i))
            Next
            ButtonCaptionKeys = Join(ButtonCaptions, ";")
        End If

        ' Application.Invoke shows the dialog on the UI thread of an open form, or here when no form
        ' is open.
        Return Application.Invoke(Function() Application.MsgBox(Me, Prompt, Title, Style, Buttons, ReplaceTable, ButtonCaptionKeys))
    End Function

#Region "Trace"

    ''' <summary>
    ''' Hands the exception to the portal's user trace. It does nothing when no portal or no trace
    ''' is attached, so callers need no guard of their own.
    ''' </summary>
    Protected Sub Trace(e As Exception)

        If m_Portal IsNot Nothing AndAlso m_Portal.m_Trace IsNot Nothing Then
            m_Portal.m_Trace.UserTrace(e, Me)
        End If
    End Sub

    ''' <summary>
    ''' Same null guards as Trace, but writes through BW2Trace instead of UserTrace.
    ''' </summary>
    Protected Sub Log(e As Exception)

        If m_Portal IsNot Nothing AndAlso m_Portal.m_Trace IsNot Nothing Then
            m_Portal.m_Trace.BW2Trace(e, Me)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' A LoginItem gets Nothing without touching m_Portal. Every other item reads from the portal's
    ''' Images, so m_Portal must be set.
    ''' </summary>
    Public Function GetIcon(Name As String) As Icon
        If TypeOf Me Is LoginItem Then
            Return Nothing
        Else
            Return m_Portal.Images.GetIcon(Name)
        End If
    End Function

    ''' <summary>
    ''' For a LoginItem the function ends without a Return and so yields False. Other items check
    ''' the portal's image cache, not the Images object that GetIcon uses.
    ''' </summary>
    Public Function IconExists(Name As String) As Boolean Implements IControlDataProvider.IconExists
        If Not TypeOf Me Is LoginItem Then
            Return m_Portal.m_ImageCache.Exists(Name)
        End If
    End Function

#Region "Actions"

    ''' <summary>
    ''' On first read the getter creates an instance by assigning through the property itself, so
    ''' the setter also points the new object's m_ControlDataProvider at this item.
    ''' </summary>
    Public Property ActionCallerInfo As ActionCallerInfo Implements IControlDataProvider.ActionCallerInfo
        Get
            If m_ActionCallerInfo Is Nothing Then
                ActionCallerInfo = New ActionCallerInfo()
            End If
            Return m_ActionCallerInfo
        End Get
        Set(value As ActionCallerInfo)
            m_ActionCallerInfo = value
            'Prior to this change we were setting on-the-fly BusinessItems reference in ActionCallerInfo so any change was immediately reflected in UI
            'Now we need a DataProvider to have the same behaviour
            m_ActionCallerInfo.m_ControlDataProvider = Me
        End Set
    End Property

    ''' <summary>
    ''' Creates the persistent, key-inheriting "Actions" menu only if it is missing, but
    ''' re-initialises m_Actions on every call.
    ''' </summary>
    Private Sub AddActions()
        If Not m_Menus.KeyExists("Actions") Then
            m_Menus.Add("Actions")
            m_Menus("Actions").m_Persistent = True
            m_Menus("Actions").InheritKey = True
        End If

        m_Actions.Init()
    End Sub


    ''' <summary>
    ''' Empty hook for subclasses, reached from MenuItemAutoComplete after the call has passed
    ''' through Application.Invoke.
    ''' </summary>
    Public Overridable Sub OnMenuItemAutoComplete(sender As Tools.MenuItem, ev As Forms.ControlEventArg)

    End Sub


    ''' <summary>
    ''' Packs sender and event args into an object array so Application.Invoke can call
    ''' MenuItemAutoCompleteInvoked with them.
    ''' </summary>
    Private Sub MenuItemAutoComplete(sender As Tools.MenuItem, ev As ControlEventArg)
        Me.Application.Invoke(New MenuItemAutoCompleteHandlerInvoker(AddressOf Me.MenuItemAutoCompleteInvoked), New [Object]() {sender, ev})
    End Sub

    Private Sub MenuItemAutoCompleteInvoked(sender As MenuItem, ev As ControlEventArg)

        OnMenuItemAutoComplete(sender, ev)

    End Sub


    ''' <summary>
    ''' Empty hook for subclasses, called after the host chain has been deactivated.
    ''' </summary>
    Public Overridable Sub OnMenuItemAdditionalButtonClicked(sender As Tools.MenuItem, ButtonKey As String)

    End Sub

    Private Sub MenusAdditionalButtonClicked(sender As Tools.MenuItem, ButtonKey As String)
        Me.Application.Invoke(New MenusAdditionalButtonClickedHandlerInvoker(AddressOf Me.MenusAdditionalButtonClickedInvoked), New [Object]() {sender, ButtonKey})
    End Sub

    ''' <summary>
    ''' Host must be set here, because DeActivateChain is called on it without a Nothing check.
    ''' </summary>
    Private Sub MenusAdditionalButtonClickedInvoked(sender As MenuItem, ButtonKey As String)
        Host.DeActivateChain()

        OnMenuItemAdditionalButtonClicked(sender, ButtonKey)

    End Sub


    ''' <summary>
    ''' Entry point for menu clicks. It forwards sender and mouse button to MenusClickHandlerInvoked
    ''' through Application.Invoke.
    ''' </summary>
    Friend Sub MenusClickHandler(ByVal sender As MenuItem, Button As MouseButtons)


        Me.Application.Invoke(New MenusClickHandlerInvoker(AddressOf MenusClickHandlerInvoked), New [Object]() {sender, Button})

    End Sub

    ''' <summary>
    ''' Deactivates the host chain when a host exists, then runs OnMenuItemClickInternal inside
    ''' ExecuteAsInteractive. The lambda ignores its IInteractive argument.
    ''' </summary>
    Friend Sub MenusClickHandlerInvoked(ByVal sender As MenuItem, Button As MouseButtons)
        Host?.DeActivateChain()
        Me.ExecuteAsInteractive(Of IInteractive)(Sub(i) Me.OnMenuItemClickInternal(sender, Button), Nothing)
    End Sub

    ''' <summary>
    ''' The Actions menu and m_Actions are cleared and rebuilt on every click, so entries added
    ''' since the last popup are picked up.
    ''' </summary>
    Private Sub ActionsMenuButtonMenuItemClicked(ByVal sender As MenuItem, ButtonClicked As MouseButtons)
        ' The implicit conversion requires sender to be a MenuButtonMenuItem.
        Dim i As MenuButtonMenuItem = sender

        Menus("Actions").Clear()
        Actions.Clear()
        Actions.Init()

        Try
            ' When the toolbar cell at m_ActionMenuButtonCellIndex still holds the clicked key,
            ' the popup opens at the point the toolbar computes for it. Otherwise it uses default
            ' anchoring.
            If Host.ToolBar.Cell(m_ActionMenuButtonCellIndex).GetItemByKey(i.m_Key) IsNot Nothing Then
                Dim NewLocation As Point = Host.ToolBar.GetContextMenuStartingPoint(m_ActionMenuButtonCellIndex, i.m_Key)
                i.ShowPopUp(Menus("Actions"), NewLocation)
            Else
                i.ShowPopUp(Menus("Actions"))
            End If


        Catch
            ' this happens when right-click on a toolbar that is not on the current page any more. 
            ' we then just fallback to the default anchoring to the bottom left corner
            i.ShowPopUp(Menus("Actions"))
        End Try

    End Sub


    ''' <summary>
    ''' Applies default values from tbActionDefaults to matching properties in two passes. Rows
    ''' whose BusinessObjectGuid is "BW2UnionDefaultValues" go first and all other rows second. For
    ''' example, with row A (union, Name X, value 1) and row B (other, Name X, value 2), X is set to
    ''' 1 and then to 2. Rows naming no existing property are skipped.
    ''' </summary>
    Private Sub SetActionDefaults(ByVal tbActionDefaults As Table, ByVal HTSQLs As Hashtable)

        Dim bBU_DefaultValues As Boolean
        Dim iRow As Integer

        ' The column lookup serves as the flag. When it converts to False, the first pass is
        ' skipped and the second pass applies every row.
        bBU_DefaultValues = tbActionDefaults.Columns("BusinessObjectGuid")

        If bBU_DefaultValues Then

            For iRow = 0 To tbActionDefaults.RowCount - 1
                If CStr(tbActionDefaults.GetValue(iRow, "BusinessObjectGuid")) = "BW2UnionDefaultValues" Then
                    If Properties.Exists(CStr(tbActionDefaults.GetValue(iRow, "Name"))) Then
                        SetDefaultValue(Properties(CStr(tbActionDefaults.GetValue(iRow, "Name"))), tbActionDefaults.GetValue(iRow, "Value"), HTSQLs, True)
                    End If
                End If
            Next

        End If


        For iRow = 0 To tbActionDefaults.RowCount - 1


            ' Skips the union rows already applied above, but only when the flag is set.
            If Not bBU_DefaultValues OrElse CStr(tbActionDefaults.GetValue(iRow, "BusinessObjectGuid")) <> "BW2UnionDefaultValues" Then
                If Properties.Exists(CStr(tbActionDefaults.GetValue(iRow, "Name"))) Then
                    SetDefaultValue(Properties(CStr(tbActionDefaults.GetValue(iRow, "Name"))), tbActionDefaults.GetValue(iRow, "Value"), HTSQLs, True)
                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' Builds the actions on first use. An unknown key throws a BW2Exception naming the key and the
    ''' object's current caption; a known action is invoked with no DBScript.
    ''' </summary>
    Public Sub InvokeAction(ActionKey As String) Implements IControlDataProvider.InvokeAction
        If Not m_Menus.KeyExists("Actions") Then
            AddActions()
        End If


        If Not m_Actions.Exists(ActionKey) Then
            Throw New BW2Exception("Unknown action: " & ActionKey & " on " & Me.BusinessObject.CurrentCaption)
        End If

        m_Actions(ActionKey).Invoke(CType(Nothing, Database.DBScript))
    End Sub


    ''' <summary>
    ''' Adds a developer submenu to a shared actions menu. This happens only for data-bound objects,
    ''' only while Alt is held as the menu is built, and only for solution developers. ItemID 0
    ''' drops the item-specific entries, and multiselect drops the GUID, open and layout entries.
    ''' </summary>
    Public Shared Sub OnAddActionsMenu(ByVal SharedActions As SharedActions, ByVal ItemID As Long, ByVal boi As BusinessObjectInfo)

        If boi.Type = BusinessObjectInfo.ObjectType.Databound Then


            If (System.Windows.Forms.Control.ModifierKeys And Keys.Alt) = Keys.Alt Then

                If boi.Portal.User.IsSolutionDeveloper Then
                    Dim s As String

                    SharedActions.MenuItem.AddSeparator()
                    SharedActions.AddActionToMenu(SharedActions.MenuItem, "BW2DeveloperActions", "BW2DeveloperActions", "tools2")

                    If Not SharedActions.IsMultiselect Then

                        If ItemID <> 0 Then
                            s = boi.Portal.Translation.GetFieldCurrentCaption("CopyItemGuid", boi.BusinessSolutionGUID)
                            ' Replaces every [{BusinessObject}] placeholder, ignoring case, with
                            ' the object's caption. A caption "Copy [{BusinessObject}] GUID" for
                            ' an object captioned "Order" becomes "Copy Order GUID".
                            s = Replace(s, "[{BusinessObject}]", boi.CurrentCaption, 1, -1, CompareMethod.Text)
                            SharedActions.AddSharedActionToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"), "CYRIVO_CopyItemGUID", s, "copy")
                        End If


                        s = boi.Portal.Translation.GetFieldCurrentCaption("CopyItemBOGuid", boi.BusinessSolutionGUID)
                        s = Replace(s, "[{BusinessObject}]", boi.CurrentCaption, 1, -1, CompareMethod.Text)
                        SharedActions.AddSharedActionToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"), "CYRIVO_CopyItemBOGUID", s, "copy")


                        SharedActions.AddSeparatorToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"))

                        ' This caption is looked up under a fixed GUID rather than
                        ' boi.BusinessSolutionGUID, and so is the Export caption below.
                        s = boi.Portal.Translation.GetFieldCurrentCaption("OpenBusinessObject", "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7")
                        SharedActions.AddSharedActionToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"), "CYRIVO_OpenBusinessObject", s, "edit")
                    End If


                    If ItemID <> 0 Then
                        SharedActions.AddSeparatorToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"))
                        s = boi.Portal.Translation.GetFieldCurrentCaption("Export", "d09c0f31-f7ca-4d8a-8dbc-a4df3b137ea7")
                        SharedActions.AddSharedActionToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"), "CYRIVO_ExportItem", s, "export")

                        ' Single quotes in the GUID are doubled for the SQL literal, and ItemID is
                        ' numeric, so it is concatenated directly. The override entry is added
                        ' only when the query's value converts to 0.
                        If CLng(boi.Portal.GetSQLValue("SELECT BusinessObjectSetting_ID FROM tbw2BusinessObjectSettings WHERE BusinessObjectSetting_BusinessObject_Guid='" & Replace(boi.GUID, "'", "''") & "' AND BusinessObjectSetting_Item_Guid=(SELECT Item_Guid FROM tbw2Items WHERE Item_ID=" & ItemID & ")")) = 0 Then
                            SharedActions.AddSeparatorToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"))
                            SharedActions.AddSharedActionToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"), "CYRIVO_OverrideObject", "BW2OverrideObject", "override")
                        End If


                        If Not SharedActions.IsMultiselect Then
                            SharedActions.AddSeparatorToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"))

                            ' Nested submenus group the web layout actions and the BOInfo
                            ' clipboard exports under the developer menu.
                            Dim m As MenuItem = SharedActions.MenuItem.Item("BW2DeveloperActions").Add("WebLayoutFunctions", "WebLayoutFunctions", "web_xml")
                            SharedActions.AddSharedActionToMenu(m, "CYRIVO_OpenWebLayout", "BW2OpenWebLayout", "web_xml")
                            SharedActions.AddSeparatorToMenu(m)
                            SharedActions.AddSharedActionToMenu(m, "CYRIVO_OverrideWebLayout", "BW2OverrideWebLayout", "web_xml")
                            SharedActions.AddSharedActionToMenu(m, "CYRIVO_OverrideWebBrowseLayout", "BW2OverrideWebBrowseLayout", "web_xml")
                            SharedActions.AddSeparatorToMenu(m)
                            SharedActions.AddSharedActionToMenu(m, "CYRIVO_ExportWebLayoutToClipboard", "BW2ExportWebLayoutToClipboard", "copy")
                            SharedActions.AddSharedActionToMenu(m, "CYRIVO_ExportWebBrowseLayoutToClipboard", "BW2ExportWebBrowseLayoutToClipboard", "copy")

                            Dim m2 As MenuItem = SharedActions.MenuItem.Item("BW2DeveloperActions").Add("BOInfoFunctions", "BOInfoFunctions", "web_xml")
                            SharedActions.AddSharedActionToMenu(m2, "CYRIVO_ExportBOInfoToClipboard", "BW2ExportBOInfoToClipboard", "copy")
                            SharedActions.AddSharedActionToMenu(m2, "CYRIVO_ExportBItemToClipboard", "BW2ExportBItemToClipboard", "copy")
                        End If


                        If boi.Portal.User.IsSolutionDeveloper Then
                            s = boi.Portal.Translation.GetFieldCurrentCaption("CopyToSolution", boi.BusinessSolutionGUID)
                            SharedActions.AddSeparatorToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"))
                            ' The CopyToSolution action is set to open read-only.
                            SharedActions.AddActionToMenu(SharedActions.MenuItem.Item("BW2DeveloperActions"), "CYRIVO_CopyToSolution", s, "navigate-forward").OpenStyle = BusinessItem.OpenStyle.OpenReadOnly
                        End If

                    End If
                End If
            End If


        End If

    End Sub

#End Region


End Class
End Namespace
