' Lets a control save, pick and apply named "views", each stored as a business item whose
' ControlView_DefinitionXML property holds the control's state. Views keeps the selected view's
' GUID, stores it in the user settings and builds toolbar items that show its caption and offer
' Save and Save As. Loading and saving open the item and pass its XML through the OnLoadView and
' OnSaveView events, so the hosting control reads or writes its own state. ViewBrowser is the
' dialog that lists this control's views. Views.ShowBrowser sets the dialog's m_Views before
' showing it, and the dialog then calls back into Views to apply a view, clear the selection or
' track a deletion.
Imports System.IO
Imports System.Xml
Imports System.Text

Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.ADODB
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls

Namespace Forms
' ***********************************************************************************************
    Public Class Views
        ''' <summary>
        ''' The control, its container and the container's portal are captured in the constructor.
        ''' Dispose sets them to Nothing, so members that use them cannot run after Dispose.
        ''' </summary>
        Private m_Control As Control
        Private m_Container As ControlContainer
        Private m_Portal As Portal

        ''' <summary>
        ''' An empty string means no view is selected. Change it through SelectedViewGUID so that
        ''' the caption and the SaveView item refresh.
        ''' </summary>
        Private m_SelectedViewGUID As String = ""

        ''' <summary>
        ''' Handlers get an XMLFile built from ControlView_DefinitionXML. After the event returns,
        ''' its XMLText is written back into that property, so handlers may edit it in place.
        ''' </summary>
        Public Event OnLoadView(ByVal XMLDOM As XMLFile)
        Public Event OnSaveView(ByVal XMLDOM As XMLFile)
        ''' <summary>
        ''' Raised by ClearSelectedView only for controls that are not a TreeGrid.
        ''' </summary>
        Public Event OnClearSelectedView()
        Sub New(ByVal Control As Control)
            m_Control = Control
            m_Container = Control.Container
            m_Portal = Control.Container.ControlDataProvider.Portal
        End Sub

        Sub Dispose()
            On Error Resume Next
            m_Control = Nothing
            m_Container = Nothing
            m_Portal = Nothing
        End Sub

        ''' <summary>
        ''' Reads the record written by SaveUserSettings: an Int32 followed by a length-prefixed
        ''' string, under the key ControlGUID &amp; "SelectedViewGUID". If ControlGUID is empty or
        ''' the key is missing, the current selection is left as it is.
        ''' </summary>
        Public Sub LoadUserSettings(ByVal ControlSettings As IUserSetting, ByVal ControlGUID As String)
            If ControlGUID <> "" AndAlso ControlSettings.KeyExists(ControlGUID & "SelectedViewGUID") Then
                Dim M As New MemoryStream(ControlSettings.GetBytes(ControlGUID & "SelectedViewGUID"))
                Dim BR As New BinaryReader(M)

                ' The leading integer is only checked for being non-negative. SaveUserSettings
                ' always writes 0 here.
                If BR.ReadInt32 >= 0 Then
                    Try
                        Dim GUID As String = BR.ReadString
                        ' A stored empty GUID clears the selection without opening any item. An
                        ' exception from ReadString or the portal lookup also clears it, through
                        ' the Catch.
                        If GUID = "" Then
                            SelectedViewGUID = ""
                        Else
                            Dim ID As Long = m_Portal.GetItemIDbyGUID(GUID)
                            ' LoadView sets SelectedViewGUID itself and catches its own load
                            ' errors.
                            LoadView(GUID)
                        End If

                    Catch Ex As Exception
                        SelectedViewGUID = ""
                    End Try
                End If

                BR.Close()
                M.Close()
            End If
        End Sub

        ''' <summary>
        ''' Writes Int32 0 and then the GUID string, in the layout LoadUserSettings expects, under
        ''' the same key.
        ''' </summary>
        Public Sub SaveUserSettings(ByVal ControlSettings As IUserSetting, ByVal ControlGUID As String)
            If ControlGUID <> "" Then
                Dim M As New MemoryStream
                Dim BW As New BinaryWriter(M)

                BW.Write(0)
                ' Appending "" turns a Nothing field into an empty string.
                ' BinaryWriter.Write(String) throws on Nothing.
                BW.Write(m_SelectedViewGUID & "")

                ControlSettings.SetValue(ControlGUID & "SelectedViewGUID", M.ToArray)

                BW.Close()
                M.Close()
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds the SaveViews dropdown on every call by removing the old one and creating a
        ''' fresh menu with SaveView and SaveViewAs. The first child becomes the default button and
        ''' supplies the tooltip. The "TTTSaveFilter" key is used only when the menu has no
        ''' children.
        ''' </summary>
        Private Sub AddDropDownButton_SaveViews(ByVal MItem As MenuItem)
            If MItem.KeyExists("SaveViews") Then MItem.Item("SaveViews").Remove()

            Dim Menu As MenuItem = (New Menus(m_Container.BusinessItem, False)).Add("DropDownMenuSaveViews")

            Menu.Add("SaveView", "SaveView", "disk", "TTTSaveView")
            ' Disabled while no view is selected, which matches Save returning early on an empty
            ' GUID.
            Menu.Item("SaveView").Enabled = m_SelectedViewGUID <> ""
            Menu.Add("SaveViewAs", "SaveViewAs", "saveviewas", "TTTSaveViewAs")

            Dim MItms As MenuItem() = Menu.GetChildren
            Dim DefaultMItm As MenuItem = Nothing
            If MItms.Length > 0 Then DefaultMItm = MItms(0)

            Dim tt As String = "TTTSaveFilter"
            If Not DefaultMItm Is Nothing Then tt = DefaultMItm.CurrentToolTipText
            MItem.AddDropDownButton("SaveViews", MItms, tt, DefaultMItm, "")
        End Sub

        ''' <summary>
        ''' Creates the ViewBrowser button and the SelectedView input only if they are missing, so
        ''' repeated calls reuse them. It then adds the button, the input and the rebuilt SaveViews
        ''' dropdown to the toolbar, each at position 0.
        ''' </summary>
        Public Sub AddToToolbar(ByVal Toolbar As ToolBar)
            Dim MItem As MenuItem = m_Control.MenuItem

            If Not MItem.KeyExists("ViewBrowser") Then MItem.Add("ViewBrowser", "", "showviewbrowser", "TTTViewBrowser")
            Toolbar.Add(MItem.Item("ViewBrowser"), False, 0)

            If Not MItem.KeyExists("SelectedView") Then
                MItem.AddInput("SelectedView", 150, "", "", "")
                ' The input only displays the caption and is never edited by the user.
                MItem.Item("SelectedView").Enabled = False
            End If
            Dim MenuItem As InputMenuItem = MItem.Item("SelectedView")
            ' The caption also serves as the tooltip key. With no selection, both are
            ' vbNullString.
            Dim DisplayText As String = GetCaption(m_SelectedViewGUID)
            MenuItem.Text = DisplayText
            MenuItem.SetToolTipTextKey(DisplayText)
            Toolbar.Add(MItem.Item("SelectedView"), False, 0)

            AddDropDownButton_SaveViews(MItem)
            Toolbar.Add(MItem.Item("SaveViews"), False, 0)
        End Sub

        ''' <summary>
        ''' Called from the SelectedViewGUID setter. It touches only items that already exist, so
        ''' before AddToToolbar has run it does nothing.
        ''' </summary>
        Private Sub UpdateMenuItems()
            Dim MItem As MenuItem = m_Control.MenuItem
            If MItem.KeyExists("SelectedView") Then
                Dim MenuItem As InputMenuItem = MItem.Item("SelectedView")
                Dim DisplayText As String = GetCaption(m_SelectedViewGUID)
                MenuItem.Text = DisplayText
                MenuItem.SetToolTipTextKey(DisplayText)
            End If

            If MItem.KeyExists("SaveViews") Then
                Dim CurrentSaveViews As DropDownButtonMenuItem = MItem.Item("SaveViews")
                Dim Menu As MenuItem = CurrentSaveViews.GetDropDownItem("SaveView")
                If Not Menu Is Nothing Then Menu.Enabled = (m_SelectedViewGUID <> "")
            End If
        End Sub

        ''' <summary>
        ''' Gives a bare &lt;View Version="1.0"&gt; root, so OnSaveView handlers always get a
        ''' document with a root element, even for a view that has never been saved.
        ''' </summary>
        Private Function InitXML() As String
            Return "<View Version=" & Chr(34) & "1.0" & Chr(34) & ">" & vbCr & "</View>"
        End Function

        ''' <summary>
        ''' Returns vbNullString when the GUID is empty or the portal maps it to ID 0. Otherwise it
        ''' returns the cached "Medium" text of the item.
        ''' </summary>
        Private Function GetCaption(ByVal GUID As String) As String
            If GUID <> "" Then
                Dim ID As Long = m_Portal.GetItemIDbyGUID(GUID)
                If ID <> 0 Then Return m_Portal.Cache.GetItemText(ID, "Medium")
            End If
            Return vbNullString
        End Function

        Property SelectedViewGUID() As String
            Get
                Return m_SelectedViewGUID
            End Get
            Set(ByVal value As String)
                ' Menus refresh only when the value actually changes. Assigning the same GUID
                ' again does nothing.
                If m_SelectedViewGUID <> value Then
                    m_SelectedViewGUID = value
                    UpdateMenuItems()
                End If
            End Set
        End Property

        ReadOnly Property ControlGUID() As String
            Get
                Return m_Control.GUID
            End Get
        End Property

        ''' <summary>
        ''' The selection is cleared before the reset. A TreeGrid restores its own layout, and any
        ''' other control must react to OnClearSelectedView.
        ''' </summary>
        Public Sub ClearSelectedView()
            SelectedViewGUID = ""

            If TypeOf m_Control Is TreeGrid Then
                DirectCast(m_Control, TreeGrid).RestoreLayout()
            Else
                RaiseEvent OnClearSelectedView()
            End If

        End Sub

        ''' <summary>
        ''' Opens the view by GUID and lets the handlers apply its XML. On failure the error is
        ''' traced and shown in a message box, and the item is closed. The inner Try swallows errors
        ''' raised while tracing or closing.
        ''' </summary>
        Public Sub LoadView(ByVal GUID As String)
            Dim BItem As BusinessItem = Nothing
            Try
                BItem = m_Portal.OpenItem(GUID, 0)

                Dim XMLDOM As New XMLFile(BItem.Properties("ControlView_DefinitionXML").Value)
                RaiseEvent OnLoadView(XMLDOM)
                BItem.Properties("ControlView_DefinitionXML").Value = XMLDOM.XMLText

                BItem.Close()

            Catch Ex As Exception
                Try
                    m_Portal.Trace.BW2Trace(Ex, Me)
                    MsgBox("Could not load view: " & Ex.Message)
                    If Not BItem Is Nothing Then
                        BItem.Close()
                        BItem = Nothing
                    End If
                Catch E As Exception
                End Try
            End Try

            ' Reached whether or not the load succeeded, so the GUID becomes the selection in both
            ' cases.
            SelectedViewGUID = GUID
        End Sub

        ''' <summary>
        ''' Called by ViewBrowser with the row's ControlView_ID and ControlView_BOID. The selection
        ''' is set before the item is opened, so it changes even if opening fails.
        ''' </summary>
        Public Sub LoadView(ByVal ID As Long, ByVal BOID As Long)
            SelectedViewGUID = m_Portal.GetItemGUIDbyID(ID)
            Dim BItem As BusinessItem = Nothing
            Try
                BItem = m_Portal.OpenItem(ID, BOID, 0)

                Dim XMLDOM As New XMLFile(BItem.Properties("ControlView_DefinitionXML").Value)
                RaiseEvent OnLoadView(XMLDOM)
                BItem.Properties("ControlView_DefinitionXML").Value = XMLDOM.XMLText

                BItem.Close()

            Catch Ex As Exception
                Try
                    m_Portal.Trace.BW2Trace(Ex, Me)
                    MsgBox("Could not load view: " & Ex.Message)
                    If Not BItem Is Nothing Then
                        BItem.Close()
                        BItem = Nothing
                    End If
                Catch E As Exception
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Does not save the item; the caller decides whether to save or show it. An empty stored
        ''' definition is replaced by InitXML before OnSaveView runs.
        ''' </summary>
        Private Sub SaveInner(ByVal BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem)
            Dim XML As String = BItem.Properties("ControlView_DefinitionXML").Value
            If XML = "" Then XML = InitXML()
            Dim XMLDOM As New XMLFile(XML)
            RaiseEvent OnSaveView(XMLDOM)
            BItem.Properties("ControlView_DefinitionXML").Value = XMLDOM.XMLText
        End Sub

        ''' <summary>
        ''' Does nothing without a selection. Setting BItem to Nothing after SaveAndClose means the
        ''' Finally closes the item only when an exception occurred earlier. That exception still
        ''' reaches the caller, because there is no Catch.
        ''' </summary>
        Public Sub Save()
            If m_SelectedViewGUID = "" Then Exit Sub
            Dim BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
            Try
                BItem = m_Portal.OpenItem(m_SelectedViewGUID, 0)
                SaveInner(BItem)
                BItem.SaveAndClose()
                BItem = Nothing
            Finally
                If Not BItem Is Nothing Then
                    BItem.Close()
                    BItem = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Creates a new view item of the fixed type GUID and records this control's GUID on it,
        ''' which is what the ViewBrowser query filters on. It fills the definition and shows the
        ''' item's dialog. If the item still has ID 0 after the dialog, the selection is not
        ''' changed.
        ''' </summary>
        Public Sub SaveAs()
            Dim BItem As OblaTec.BW2Browser.BusinessObjects.BusinessItem = Nothing
            Try
                BItem = m_Portal.CreateItem("63591329-aa4a-4163-ab4d-69359562f362", False)
                BItem.Properties("ControlView_Control_GUID").Value = m_Control.GUID
                SaveInner(BItem)
                BItem.ShowDialog()
                If BItem.ID <> 0 Then SelectedViewGUID = BItem.GUID
                BItem = Nothing
            Finally
                If Not BItem Is Nothing Then
                    BItem.Close()
                    BItem = Nothing
                End If
            End Try
        End Sub

        ''' <summary>
        ''' The browser is created through the container's business item and receives this Views in
        ''' m_Views before ShowDialog. Without m_Views, its event handler ignores every event.
        ''' Errors are traced and the browser is closed, with no message box.
        ''' </summary>
        Public Sub ShowBrowser()
            Dim ViewBrowser As ViewBrowser = Nothing
            Try
                ViewBrowser = m_Container.BusinessItem.CreateItem("d1ba3edd-8c30-4bc1-9c40-9885f04a5a4e", False)
                ViewBrowser.m_Views = Me
                ViewBrowser.ShowDialog()

            Catch Ex As Exception
                Try
                    m_Portal.Trace.BW2Trace(Ex, Me)

                    If Not ViewBrowser Is Nothing Then
                        ViewBrowser.Close()
                        ViewBrowser = Nothing
                    End If
                Catch E As Exception

                End Try
            End Try

        End Sub

    End Class

    Public Class ViewBrowser
        Inherits BusinessItem

        ''' <summary>
        ''' Set by Views.ShowBrowser. OnControlEvent exits while it is Nothing.
        ''' </summary>
        Friend m_Views As Views

        ''' <summary>
        ''' ID of a row being deleted that is also the selected view, with 0 meaning none. It is set
        ''' on DeleteItem and checked on the next data refresh.
        ''' </summary>
        Private m_ToDeleteID As Long = 0

        ''' <summary>
        ''' If the pending ID no longer has a row, the deletion happened and the selection is
        ''' cleared. For example, with RowCount 5, an index of -1 clears it, while an index of 2
        ''' keeps it. The Finally resets the ID in every case, so each deletion is checked once.
        ''' </summary>
        Private Sub CheckSelectedView(ByVal Table As Table)
            If m_ToDeleteID = 0 Then Exit Sub

            Try
                Dim Index As Integer = Table.GetRowIndex(m_ToDeleteID, "ControlView_ID")
                If Index < 0 OrElse Index >= Table.RowCount Then
                    m_Views.ClearSelectedView()
                End If
            Catch Ex As Exception
                Portal.Trace.BW2Trace(Ex, Me)
            Finally
                m_ToDeleteID = 0
            End Try

        End Sub

        ''' <summary>
        ''' Hides the host's own toolbar and puts both apply buttons into one new cell of the
        ''' TGMyViews toolbar. They are added only when neither exists, so refilling does not
        ''' duplicate them.
        ''' </summary>
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            Host.ToolBar.Visible = False

            Dim TreeGrid As TreeGrid = Host.Control("TGMyViews")
            If Not TreeGrid.ToolBar.Exists("AddView") AndAlso Not TreeGrid.ToolBar.Exists("AddDefaultView") Then
                Dim CellPos As Integer = TreeGrid.ToolBar.AddCell(False)

                TreeGrid.ToolBar.Add("AddView", "ApplyView", "apply_view", "TTTApplyView", True, CellPos)
                TreeGrid.ToolBar.Add("AddDefaultView", "ApplyDefaultView", "apply_defaultview", "TTTApplyDefaultView", True, CellPos)
            End If

        End Sub

        Protected Overrides Sub OnControlEvent(ByVal sender As Control, ByVal e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            If m_Views Is Nothing Then Exit Sub

            Select Case sender.Name
                Case "TGMyViews"
                    ' Handles the refresh with its own query: views for this control's GUID whose
                    ' owner is user 0 or the current user. Single quotes in the GUID are doubled
                    ' to fit the SQL string literal. The deletion check runs on the new table
                    ' before the grid gets it.
                    If TypeOf e Is TreeGrid.RefreshingData Then
                        Dim RefreshingData As TreeGrid.RefreshingData = e
                        RefreshingData.Handled = True
                        Dim SQL As String = "SELECT * FROM tbw2ControlsViews "
                        SQL &= "WHERE (ControlView_Control_GUID = '" & Replace(m_Views.ControlGUID, "'", "''") & "')"
                        SQL &= "AND (ControlView_User_ID = 0 OR ControlView_User_ID = " & m_Portal.User.ID & ")"
                        Dim Table As Table = GetTable(SQL)
                        CheckSelectedView(Table)
                        RefreshingData.Table = Table

                    ElseIf TypeOf e Is TreeGrid.DoubleClickRow OrElse e.Name = "MenuItem.AddView" Then
                        e.Handled = True
                        With DirectCast(sender, TreeGrid).InnerTable
                            m_Views.LoadView(.GetValue("ControlView_ID"), .GetValue("ControlView_BOID"))
                        End With
                        Me.Close()

                    ElseIf e.Name = "MenuItem.AddDefaultView" Then
                        e.Handled = True
                        m_Views.ClearSelectedView()
                        Me.Close()

                    ElseIf e.Name = "MenuItem.DeleteItem" Then
                        Dim ID As Long = DirectCast(sender, TreeGrid).InnerTable.GetValue("ControlView_ID")
                        If m_Views.SelectedViewGUID = Portal.GetItemGUIDbyID(ID) Then
                            m_ToDeleteID = ID
                        End If

                    ElseIf TypeOf e Is TreeGrid.QueryMenuItemEnabled AndAlso Not Portal.User.IsSolutionDeveloper AndAlso Not Portal.User.IsPortalAdministrator Then
                        Dim QueryMenuItemEnabled As TreeGrid.QueryMenuItemEnabled = e

                        If QueryMenuItemEnabled.Key = "DeleteItem" OrElse QueryMenuItemEnabled.Key = "OpenItem" Then
                            If Portal.User.ID <> CLng(DirectCast(sender, TreeGrid).InnerTable.GetValue("ControlView_User_ID")) Then
                                QueryMenuItemEnabled.Handled = True
                                QueryMenuItemEnabled.Return = False
                            End If
                        End If

                    End If
            End Select

        End Sub

    End Class

' ***********************************************************************************************
End Namespace
