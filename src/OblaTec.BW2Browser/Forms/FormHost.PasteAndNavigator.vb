' Handles the designer's paste of clipboard layout data, the registry of control names, captions,
' layout export to XML, the tree navigator beside the chained containers, the preview host and the
' splitter mouse handling. Paste reads the Shared clipboard fields (m_ClipboardType, m_Clipboard,
' m_WasCopied) and the Shared selection (m_SelectedControl, m_MultiSelectContainer), which it also
' rewrites. UpdateNavigator fills m_NavigationElements with either "container" or
' "container.pagekey" strings per tree node, and m_Navigator_AfterSelect splits those strings to
' expand the chosen container and activate its page. Navigator, preview and toolbar changes all
' adjust m_LeftOffset or m_RightOffset and then call OnResize so the layout picks up the new
' margins.
#Region " Imports "

Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Xml
Imports System.IO

Imports OblaTec.BW2Browser.Forms.RadDatePicker
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Skin
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.BW2Input
Imports OblaTec.BW2Browser.Collections
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Controls.Design
Imports OblaTec.BW2Browser.fwTemplates
Imports OblaTec.BW2Browser.DataAccess
Imports OblaTec.BW2Browser.Forms

Imports OblaTec.BW2Browser.DBAccess
#End Region

Namespace Forms

    Partial Public Class FormHost

        Inherits Control

        Implements IScrollable

        'Active Splitter = Splitter that is moving


        'a formthost should have a list of registered names

        Friend Shared Sub Paste()
            ' A paste needs both a clipboard type and a current selection, because the selection
            ' decides where the pasted content goes.
            If m_ClipboardType = Clipboardtype.none Then
                Exit Sub
            End If
            If m_SelectedControl Is Nothing Then
                Exit Sub
            End If
            ' The clipboard bytes are read in sequence. A container paste reads a Boolean and then
            ' the layout, a control paste reads a type name and then the layout, and a
            ' multi-control paste reads a page layout, so this order must match the order used
            ' when the data was written.
            Dim s As New MemoryStream(m_Clipboard)
            Dim t As BinaryReader = New BinaryReader(s)
            Dim ctr As ControlContainer
            ' A selected container is itself the target. A selected control pastes into the
            ' container that holds it. A selected Page, which is a multi-selection, pastes into
            ' the container remembered for that multi-selection.
            If TypeOf m_SelectedControl Is ControlContainer Then
                ctr = m_SelectedControl
            ElseIf TypeOf m_SelectedControl Is Control Then
                ctr = CType(m_SelectedControl, Control).Container
            ElseIf TypeOf m_SelectedControl Is Page Then
                ctr = m_MultiSelectContainer
            Else
                Exit Sub    'don't know what this is
            End If
            ' The flag stays set while the clipboard is read and the new objects are added, and it
            ' is cleared only after both streams are closed.
            m_Pasting = True
            Select Case m_ClipboardType
                Case clipboardtype.Container
                    Dim ct As Container
                    ' Only a Container target accepts a container paste; any other
                    ' ControlContainer skips this case and still gets the streams closed below.
                    If TypeOf ctr Is Container Then
                        Dim pCont As Container
                        pCont = ctr
                        Dim add As Boolean
                        ' The leading Boolean picks the placement. True links the new container in
                        ' as the first child of the target, and False links it in as the next
                        ' sibling after the target in the chain.
                        add = t.ReadBoolean
                        ct = ctr.Host.Containers.AddContainer()
                        If add Then
                            ct.Parent = pCont
                            ct.NextContainer = pCont.FirstChild
                            pCont.FirstChild = ct
                        Else
                            ct.NextContainer = pCont.NextContainer
                            pCont.NextContainer = ct
                        End If

                        ' The layout is read after the new container is linked into the chain, and
                        ' then the target rearranges its chain to include it.
                        ct.SetLayoutStream(t)
                        pCont.Chainarrange()
                        SelectedControl = ct
                        ' For copied data, the container, each of its pages and each control on
                        ' those pages get fresh GUIDs, so none of them keeps the GUID of the
                        ' object it was copied from.
                        If m_WasCopied Then
                            ct.SetNewGUID()
                            Dim i As Integer
                            For i = 0 To ct.m_PageCount - 1
                                Dim j As Integer
                                ct.m_Pages(i).SetNewGUID()
                                For j = 0 To ct.m_Pages(i).ControlCount - 1
                                    ct.m_Pages(i).Control(j).SetNewGUID()

                                Next

                            Next
                        End If
                    End If
                Case Clipboardtype.Control
                    Dim ctrl As Control
                    ' The first string in the stream is the control type name, which
                    ' CreateInstance uses to build the control inside the target container.
                    ctrl = ctr.App.Controls.CreateInstance(t.ReadString, ctr)
                    ctrl.setLayoutStream(t)
                    ctr.Add(ctrl)
                    If m_WasCopied Then
                        ctrl.SetNewGUID()
                    End If
                    ' A single pasted control always lands at the target's inner top-left corner,
                    ' whatever its stored position was.
                    ctrl.Position = New Point(ctr.LeftBorder, ctr.UpperBorder)
                    ctrl.processvisibility()
                    SelectedControl = ctrl
                Case Clipboardtype.MultiControl
                    ' A temporary Page reads all the copied controls, and each control is then
                    ' moved into the target container.
                    Dim newpage As New Page(ctr)
                    Dim i As Integer
                    ' The minimum X and Y over all controls start from the container's box size.
                    ' Example: controls at (40,30) and (100,80) with borders 5 and 5 give
                    ' f_left=40 and f_top=30, so they move to (5,5) and (65,55). The group keeps
                    ' its shape and its top-left corner sits on the borders.
                    Dim f_left As Integer = ctr.Box.Size.Width
                    Dim f_top As Integer = ctr.Box.Size.Height
                    Dim g As Graphics

                    newpage.SetLayoutStream(t, ctr)
                    For i = 0 To newpage.ControlCount - 1
                        If newpage.Control(i).Position.X < f_left Then
                            f_left = newpage.Control(i).Position.X
                        End If
                        If newpage.Control(i).Position.Y < f_top Then
                            f_top = newpage.Control(i).Position.Y
                        End If
                    Next
                    For i = 0 To newpage.ControlCount - 1
                        If m_WasCopied Then
                            newpage.Control(i).SetNewGUID()
                        End If
                        newpage.Control(i).Position = New Point(newpage.Control(i).Position.X - f_left + ctr.LeftBorder, newpage.Control(i).Position.Y - f_top + ctr.UpperBorder)

                        newpage.Control(i).processvisibility()

                        ctr.Add(newpage.Control(i))

                    Next

                    ' The property is cleared first, then the raw fields are set so the new page
                    ' becomes the multi-selection. Storing ctr as m_MultiSelectContainer means a
                    ' following paste resolves its target to the same container through the Page
                    ' branch above.
                    SelectedControl = Nothing
                    m_MultiSelectContainer = ctr
                    m_SelectedControl = newpage
                    ' The pasted controls are drawn straight onto the container, and the Graphics
                    ' object is disposed afterwards.
                    g = ctr.CreateGraphics()
                    For i = 0 To newpage.ControlCount - 1
                        newpage.Control(i).Paint(g)
                    Next

                    g.Dispose()

            End Select
            t.Close()
            s.Close()
            m_Pasting = False
        End Sub


        Friend ReadOnly Property EditItem() As EditLayoutBusinessItem
            Get
                Return m_EditItem
            End Get
        End Property
        ''' <summary>
        ''' Reading returns the stored flag; writing goes through SetEditmode.
        ''' </summary>
        Public Property Editmode() As Boolean
            <DebuggerStepThrough()>
            Get
                Return m_Editmode
            End Get
            Set(ByVal Value As Boolean)
                SetEditmode(Value)
            End Set
        End Property

        'Contains the firstcontainer, each firstcontainer contains the consecutive containers

        Private Shared Sub SelectedControlMove(ByVal sender As Control, ByRef Position As Point, ByRef Size As System.Drawing.Size)
            ' Copies a moved control's new position into the Position.x and Position.y properties
            ' of the open edit item as strings. Nothing happens when there is no open edit item,
            ' and failures while writing the properties are ignored.
            If m_EditItem Is Nothing OrElse m_EditItem.CurrentItem Is Nothing OrElse m_EditItem.CurrentItem.IsClosed Then Exit Sub
            Try
                m_EditItem.CurrentItem.Properties("Position.x").Value = CStr(Position.X)
                m_EditItem.CurrentItem.Properties("Position.y").Value = CStr(Position.Y)
            Catch
            End Try
        End Sub
        ''' <summary>
        ''' Copies a resized control's new size into the Size.Width and Size.Height properties of
        ''' the open edit item. It does nothing without an open item and ignores write failures.
        ''' </summary>
        Private Shared Sub SelectedControlResize(ByVal sender As Control, ByRef Position As Point, ByRef Size As System.Drawing.Size)
            If m_EditItem Is Nothing OrElse m_EditItem.CurrentItem Is Nothing OrElse m_EditItem.CurrentItem.IsClosed Then Exit Sub

            Try
                m_EditItem.CurrentItem.Properties("Size.Width").Value = CStr(Size.Width)
                m_EditItem.CurrentItem.Properties("Size.Height").Value = CStr(Size.Height)
            Catch
            End Try

        End Sub

        Public ReadOnly Property BusinessItem() As BusinessItem
            <DebuggerStepThrough()>
            Get
                Return m_BusinessItem
            End Get
        End Property

        Public ReadOnly Property ControlDataProvider() As IControlDataProvider
            <DebuggerStepThrough()>
            Get
                Return m_controlDataProvider
            End Get
        End Property
        ''' <summary>
        ''' Appends the smallest positive number that gives an unregistered name. Example: a type
        ''' named Button with Button1 and Button2 taken returns Button3; with only Button2 taken it
        ''' returns Button1. The name is not registered here, so the caller must still call
        ''' RegisterName.
        ''' </summary>
        Friend Function GetNewName(ByVal ControlType As Type) As String

            Dim NewName As String
            Dim i As Integer
            NewName = ControlType.Name
            i = 1
            While (m_ControlNames.ContainsKey(NewName & i))
                i = i + 1
            End While
            NewName = NewName & i

            GetNewName = NewName

        End Function

        Friend Function NameExists(ByVal Name As String) As Boolean
            Return (m_ControlNames.ContainsKey(Name))

        End Function

        ''' <summary>
        ''' Duplicate names are refused with an ArgumentException instead of overwriting the
        ''' existing entry.
        ''' </summary>
        Friend Sub RegisterName(ByVal Name As String, ByVal Obj As Object)
            If m_ControlNames.ContainsKey(Name) Then
                Throw New ArgumentException("Name exists !")
            Else
                m_ControlNames.Add(Name, Obj)
            End If
        End Sub

        ''' <summary>
        ''' Removing a name that is not registered throws instead of being ignored.
        ''' </summary>
        Friend Sub DeRegisterName(ByVal Name As String)

            If Not m_ControlNames.ContainsKey(Name) Then
                Throw New ArgumentException("Name doesn't exist !")
            Else
                m_ControlNames.Remove(Name)
            End If
        End Sub

        ''' <summary>
        ''' The same name is returned unchanged. If OldName is not registered, nothing changes and
        ''' the function returns Nothing. Both checks on NewName run before the old entry is
        ''' removed, so a rejected rename leaves the registry as it was.
        ''' </summary>
        Friend Function Rename(ByVal OldName As String, ByVal NewName As String) As String
            If OldName = NewName Then
                Rename = NewName
                Exit Function
            End If
            If m_ControlNames.ContainsKey(OldName) Then
                If m_ControlNames.ContainsKey(NewName) Then
                    Throw New ArgumentException("this name already exists: " & NewName)
                End If
                If NewName = "" Then
                    Throw New ArgumentException("name can't be empty !")
                End If
                Dim o As Object = m_ControlNames.Item(OldName)
                m_ControlNames.Remove(OldName)

                m_ControlNames.Add(NewName, o)

                Rename = NewName
            End If
        End Function
        ''' <summary>
        ''' The setter stores the key and then resolves the caption through the business item. If
        ''' that lookup fails, including when there is no business item, the previous caption is
        ''' kept.
        ''' </summary>
        Public Overridable Property CaptionKey() As String
            Get
                Return m_CaptionKey
            End Get
            Set(ByVal Value As String)
                m_CaptionKey = Value
                Try
                    CurrentCaption = BusinessItem.GetCaptionByKey(m_CaptionKey)
                Catch
                End Try

            End Set
        End Property
        ' Declared in FormHost.vb; this repeat is left out of the build.
#If FORMHOST_FIELDS_REPEATED Then
        Private m_raisingEvent As Boolean
#End If
        ''' <summary>
        ''' With no explicit caption but a key set, the getter looks the caption up on every read.
        ''' </summary>
        Public Overridable Property CurrentCaption() As String
            Get
                If m_CurrentCaption = "" AndAlso Not (m_CaptionKey = "") Then
                    Return BusinessItem.GetCaptionByKey(m_CaptionKey)
                Else
                    Return m_CurrentCaption
                End If
            End Get
            Set(ByVal Value As String)
                ' CaptionChanged is raised only for a real change. m_raisingEvent blocks a nested
                ' raise if a handler sets the caption again; the handler's value is still stored.
                ' Finally clears the flag even when a handler throws.
                If Not Value = m_CurrentCaption Then
                    m_CurrentCaption = Value
                    If Not m_raisingEvent Then
                        Try
                            m_raisingEvent = True
                            Dim ctlev As New ControlEventArg("CaptionChanged", Nothing)
                            RaiseEvent ControlEvent(Me, ctlev)

                        Finally
                            m_raisingEvent = False
                        End Try
                    End If
                End If

            End Set
        End Property

        Public Overridable Property CurrentIcon() As Icon
            Get

            End Get
            Set(ByVal value As Icon)

            End Set
        End Property
        ''' <summary>
        ''' Converts the numeric ID to a GUID through the portal's configuration info and uses the
        ''' GUID overload.
        ''' </summary>
        Public Sub ShowBrowseLayout(ByVal ID As Long)

            ShowBrowseLayout(Me.Container.ControlDataProvider.Portal.ConfigurationInfo.GetGUIDFromID(ID))

        End Sub

        ''' <summary>
        ''' An empty GUID does nothing. Any failure to look up the browse info is rethrown as a
        ''' plain "invalid guid !" exception. A failure to create the item is traced and ends the
        ''' method quietly.
        ''' </summary>
        Public Sub ShowBrowseLayout(ByVal GUID As String)
            Dim bi As BusinessItem
            If Not GUID = "" Then
                Dim bwi As IBrowseable
                Try
                    bwi = Container.ControlDataProvider.Portal.ConfigurationInfo.GetBrowseInfo(GUID)
                Catch ex As Exception
                    Throw New Exception("invalid guid !")
                End Try
                Try
                    bi = Container.BusinessItem.CreateItem("32524489-9748-40bd-a5f6-bf53585b8cc2", False)
                Catch ex As Exception
                    Try
                        bi.Close()

                    Catch

                    End Try
                    TraceError(ex)
                    Exit Sub
                End Try

                ' The created item is treated as a BrowseLayoutItem, given the browse info with
                ' empty strings and False, and shown with this host as owner.
                If Not bi Is Nothing Then
                    CType(bi, BrowseLayoutItem).SetBrowseInfo(bwi, "", "", "", "", False)
                    bi.Show(Me)

                End If


            End If
        End Sub



        ''' <summary>
        ''' The base host always reports False; subclasses may override it.
        ''' </summary>
        Public Overridable ReadOnly Property ShowingAsDialog() As Boolean
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' The first FormHost exported within a Context writes the full FrameSet. Any FormHost
        ''' reached later in the same export writes only a BW2FormHost element with its source
        ''' attributes. No Context means nothing is written.
        ''' </summary>
        Public Overrides Sub ExportLayout(ByVal tw As XmlTextWriter, ByVal Context As ExportContext)

            If Context Is Nothing Then Exit Sub

            If CType(Context.CustomData("HadExportedFormHost"), Boolean) Then
                tw.WriteStartElement("BW2FormHost")

                WriteControlAttributes(tw, Context)

                tw.WriteAttributeString("SourceType", m_IDSourceType.ToString)
                If Not m_IDSourceControl Is Nothing Then
                    tw.WriteAttributeString("SourceControlGuid", m_IDSourceControl.GUID)
                End If
                If Not m_StaticItemGUID = "" Then tw.WriteAttributeString("StaticItemGuid", m_StaticItemGUID)

                If m_ShowOptionalToolBar Then tw.WriteAttributeString("ShowOptionalToolBar", "1")
                If m_ShowOptionalStatusBar Then tw.WriteAttributeString("ShowOptionalStatusBar", "1")

                tw.WriteEndElement()
                Exit Sub
            End If

            ' The flag is set before the containers are exported, so nested hosts reached during
            ' that recursion take the short branch above.
            Context.CustomData("HadExportedFormHost") = True

            tw.WriteStartElement("FrameSet")
            If Not Name = "" Then

                tw.WriteAttributeString("Key", Name)

            End If

            tw.WriteAttributeString("FrameStyle", CStr(Style))

            ' Without a Containers tree, each ControlContainer gets its own Frame. Keys come from
            ' the host name plus the index, or from "Frame_" plus the index; for example, a host
            ' named Main with two containers gives Main_0 and Main_1.
            If Containers Is Nothing Then
                Dim i As Integer
                Dim CCtr() As ControlContainer
                CCtr = ControlContainers
                For i = 0 To CCtr.GetUpperBound(0)

                    tw.WriteStartElement("Frame")
                    If Not Name = "" Then
                        tw.WriteAttributeString("Key", Name & "_" & i.ToString)

                    Else
                        tw.WriteAttributeString("Key", "Frame_" & i.ToString)
                    End If

                    CCtr(i).ExportLayout(tw, Context)

                    tw.WriteEndElement()
                Next
            Else
                ' With a Containers tree, one Frame wraps the whole tree.
                tw.WriteStartElement("Frame")
                If Not Name = "" Then
                    tw.WriteAttributeString("Key", Name)

                End If

                Containers.ExportLayout(tw, Context)
                tw.WriteEndElement()
            End If

            tw.WriteEndElement()
        End Sub




        ''' <summary>
        ''' Rebuilds the navigator tree from the chained containers and decides whether it is shown.
        ''' Without a chain, the navigator is hidden and any left margin is dropped before the
        ''' layout is redone.
        ''' </summary>
        Private Sub UpdateNavigator()
            If m_BusinessItem Is Nothing Then
                Exit Sub
            End If

            If m_ChainContainers Is Nothing Then
                m_Navigator.Visible = False

                If m_LeftOffset > 0 Then
                    m_ObjectLeftOffset = 0
                    m_LeftOffset = 0
                    OnResize(Position, Size)

                End If
                Exit Sub
            End If

            Dim c As Container
            Dim i As Integer
            Dim scn As TreeNode

            ' The node-to-name map is cleared together with the nodes, so no stale node keeps a
            ' lookup entry. Both early exits above return before BeginUpdate, so BeginUpdate and
            ' EndUpdate stay paired.
            m_Navigator.BeginUpdate()
            m_NavigationElements.Clear()
            m_Navigator.Nodes.Clear()


            c = m_ChainContainers.FirstContainer

            Dim ValidEntries As Integer = 0

            ' Visibility is rechecked before protection is read. A protected container is skipped
            ' along with all its pages.
            While Not c Is Nothing
                c.CheckVisibility()
                If c.m_Protector.IsProtected Then
                    c = c.NextContainer
                    Continue While
                End If

                ' Top-level nodes map to the bare container name, and page nodes below map to
                ' "name.pagekey"; AfterSelect depends on this format.
                scn = m_Navigator.Nodes.Add(c.m_CurrentCollapsedCaption)
                m_NavigationElements(scn) = c.Name
                scn.ImageIndex = 1
                scn.SelectedImageIndex = 1
                ValidEntries = ValidEntries + 1

                ' Unprotected pages are counted first. Page nodes are added only when more than
                ' one page is left. With exactly one page, a container set to ExpandType.Always is
                ' removed from the tree and the count. With none, the container node stays without
                ' children.
                If c.Pages.Count > 0 Then
                    'expand new nodes.
                    Dim ValidSubEntries As Integer = 0

                    For i = 0 To c.Pages.Count - 1
                        c.Pages(i).CheckVisibility()
                        If c.Pages(i).Protector.IsProtected Then
                            Continue For
                        End If
                        ValidSubEntries = ValidSubEntries + 1
                    Next
                    If ValidSubEntries > 1 Then
                        For i = 0 To c.Pages.Count - 1
                            If c.Pages(i).Protector.IsProtected Then
                                Continue For
                            End If
                            Dim sc As TreeNode
                            sc = scn.Nodes.Add(c.Pages(i).CurrentCaption)
                            m_NavigationElements(sc) = c.Name & "." & c.Pages(i).m_Key
                            sc.ImageIndex = 2
                            sc.SelectedImageIndex = 2
                            ValidEntries = ValidEntries + 1
                        Next
                    ElseIf ValidSubEntries = 1 Then
                        If c.m_DefaultExpanded = Forms.Container.ExpandType.Always Then
                            ValidEntries = ValidEntries - 1
                            m_Navigator.Nodes.Remove(scn)
                        End If
                    End If

                End If
                c = c.NextContainer
            End While

            ' ValidEntries counts container and page nodes together. Example: two containers with
            ' two visible pages each give 2+4=6, so the tree is shown. Fewer than 5 entries turn
            ' ShowNavigator off.
            If ValidEntries < 5 Then
                ShowNavigator = False
            Else
                m_Navigator.ExpandAll()
                If ShowNavigator Then

                    ' The stored width is used, and an unset width of 0 falls back to 200. The
                    ' width becomes the left margin only when the user setting Navigator.Visible
                    ' is true.
                    m_ObjectLeftOffset = ControlDataProvider.UserSettings.GetInteger("Navigator.Width")
                    If m_ObjectLeftOffset = 0 Then
                        m_ObjectLeftOffset = 200
                    End If
                    If ControlDataProvider.UserSettings.GetBoolean("Navigator.Visible") Then
                        m_LeftOffset = m_ObjectLeftOffset
                    End If
                    If m_LeftOffset > 0 Then
                        m_Navigator.Visible = True
                    End If
                    OnResize(Position, Size)
                End If

            End If
            m_Navigator.EndUpdate()
            m_Outer_Resize(Me, Nothing)
        End Sub


        ''' <summary>
        ''' Only mouse or keyboard selections act. The guard skips the AfterSelect raised when the
        ''' selection is cleared at the end of this handler.
        ''' </summary>
        Private Sub m_Navigator_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles m_Navigator.AfterSelect

            Try

                If m_IgnoreSelectionChange Then Exit Sub


                If e.Action = TreeViewAction.ByKeyboard OrElse e.Action = TreeViewAction.ByMouse Then
                    If Not e.Node Is Nothing AndAlso Not m_ChainContainers Is Nothing Then
                        ' A child node carries "container.pagekey". That page is activated on its
                        ' container, every other container in the chain is collapsed, and the
                        ' chosen one is expanded.
                        If Not e.Node.Parent Is Nothing Then
                            Dim parts() As String
                            parts = Split(CType(m_NavigationElements.Item(e.Node), String), ".")
                            Dim selectedContainer As Container
                            selectedContainer = CType(Container(parts(0)), Container)

                            Dim c As Container

                            c = m_ChainContainers.FirstContainer
                            ' The first loop collapses the containers before the selected one and
                            ' the second collapses the ones after it. If the selected container is
                            ' not in the chain, c ends as Nothing and nothing is expanded.
                            While Not c Is selectedContainer AndAlso Not c Is Nothing

                                c.Expanded = False
                                c = c.NextContainer
                            End While

                            Dim d As Container
                            d = c
                            While Not d Is Nothing
                                If Not d Is selectedContainer Then
                                    d.Expanded = False
                                End If
                                d = d.NextContainer
                            End While
                            If Not c Is Nothing Then
                                c.SetActivePage(parts(1))
                                c.Expanded = True
                            End If
                        Else
                            ' A top-level node carries only the container name, so the container
                            ' is expanded without changing its active page.
                            Dim parts() As String
                            parts = Split(CType(m_NavigationElements.Item(e.Node), String), ".")
                            Dim selectedContainer As Container
                            selectedContainer = CType(Container(parts(0)), Container)

                            Dim c As Container
                            Dim i As Integer
                            c = m_ChainContainers.FirstContainer
                            i = e.Node.Index

                            While Not c Is selectedContainer AndAlso Not c Is Nothing

                                c.Expanded = False
                                c = c.NextContainer
                            End While

                            Dim d As Container
                            d = c
                            While Not d Is Nothing
                                If Not d Is selectedContainer Then
                                    d.Expanded = False
                                End If
                                d = d.NextContainer
                            End While
                            If Not c Is Nothing Then
                                c.Expanded = True
                            End If
                        End If
                    End If
                End If

                ' Clearing the selection lets the same node be picked again and still raise
                ' AfterSelect. The guard keeps this programmatic change from being handled, and
                ' the Catch below ignores any failure, such as a node without a map entry.
                m_IgnoreSelectionChange = True
                m_Navigator.SelectedNode = Nothing
                m_IgnoreSelectionChange = False

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Sets the Navigator menu item's check mark, picture and tooltip from whether a left
        ''' margin is in use, then redoes the layout.
        ''' </summary>
        Private Sub UpdateNavigatorDisplay()
            m_Navigator.SuspendLayout()
            If Not m_MyMenu Is Nothing AndAlso Not m_MyMenu.Item("Navigator") Is Nothing Then

                m_MyMenu.Item("Navigator").Checked = m_LeftOffset > 0
                If m_LeftOffset > 0 Then
                    m_MyMenu.Item("Navigator").PictureID = "ContainerExpanded"
                    m_MyMenu.Item("Navigator").SetToolTipTextKey("HideNavigator")

                Else
                    m_MyMenu.Item("Navigator").PictureID = "ContainerCollapsed"
                    m_MyMenu.Item("Navigator").SetToolTipTextKey("ShowNavigator")

                End If
                ToolBar.Refresh()
            End If
            OnResize(Position, Size)

            m_Outer_Resize(Me, Nothing)
            m_Navigator.ResumeLayout()
        End Sub


        Private Sub m_Navigator_AfterExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles m_Navigator.AfterExpand
            ' Image 1 marks an expanded node and 0 a collapsed one; UpdateNavigator uses 1 for
            ' containers and 2 for pages.
            e.Node.ImageIndex = 1
            e.Node.SelectedImageIndex = 1
        End Sub

        Private Sub m_Navigator_AfterCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles m_Navigator.AfterCollapse
            e.Node.ImageIndex = 0
            e.Node.SelectedImageIndex = 0
        End Sub

        Private Sub m_Navigator_BeforeSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs) Handles m_Navigator.BeforeSelect
            Dim s As TreeNode
            s = m_Navigator.SelectedNode

        End Sub
        Public ReadOnly Property PreviewHost() As FormHost
            Get
                Return m_Preview
            End Get
        End Property

        ''' <summary>
        ''' Builds a new frame inside m_Outer, forwards its ControlEvent to this host, and creates
        ''' the preview host named "Preview" with toolbar and status bar in Create mode. The preview
        ''' stays unused until ShowPreview sets a right margin.
        ''' </summary>
        Public Sub CreatePreviewHost()
            Dim Frame As New ControlContainer(Me.m_Outer, Me, Me.Application)
            AddHandler Frame.ControlEvent, AddressOf ContainersControlEvent

            m_Preview = New FormHost(Frame, Nothing) With {.ShowToolBar = True, .ShowStatusBar = True, .m_IDSourceType = IDSourceType.Create, .m_Name = "Preview"}
        End Sub
        ''' <summary>
        ''' Drops the right margin and hides the preview. It does nothing before CreatePreviewHost
        ''' has run.
        ''' </summary>
        Public Sub HidePreview()

            If Not m_Preview Is Nothing Then
                m_RightOffset = 0

                m_Preview.Visible = False
                OnResize(Position, Size)
            End If

        End Sub
        ''' <summary>
        ''' Restores the stored right margin and shows the preview. It does nothing before
        ''' CreatePreviewHost has run.
        ''' </summary>
        Public Sub ShowPreview()

            If Not m_Preview Is Nothing Then
                m_RightOffset = m_ObjectRightOffset
                m_Preview.Visible = True
                OnResize(Position, Size)
            End If

        End Sub

        ''' <summary>
        ''' Opens the developer popup only when the menu has children and the business item's parent
        ''' test passes.
        ''' </summary>
        Friend Sub ShowMyMenu()
            If m_MyMenu Is Nothing Then Exit Sub
            If Not m_MyMenu.HasChildren Then Exit Sub
            ' Taken together, both conditions hide the menu whenever the parent's business object
            ' GUID equals the constant, unless that parent is a closed item that is not a
            ' LoginItem. No item, no parent or a different GUID lets the menu show.
            If m_BusinessItem Is Nothing OrElse m_BusinessItem.Parent Is Nothing OrElse TryCast(m_BusinessItem.Parent, LoginItem) Is Nothing OrElse Not m_BusinessItem.Parent.BusinessObject.GUID = "ab59c7dc-26d1-44d8-98ec-1ab615ac4aa9" Then
                If m_BusinessItem Is Nothing OrElse Me.m_BusinessItem.Parent Is Nothing OrElse TypeOf m_BusinessItem.Parent Is LoginItem OrElse m_BusinessItem.Parent.IsClosed OrElse Not m_BusinessItem.Parent.BusinessObject.GUID = "ab59c7dc-26d1-44d8-98ec-1ab615ac4aa9" Then
                    If m_MyMenu.Item("DeveloperMenu") IsNot Nothing Then

                        Try
                            ' ChangeEditmode is enabled only outside edit mode, for a solution
                            ' developer, and when the definition is valid. A missing menu path is
                            ' ignored.
                            m_MyMenu.Item("Host").Item("DeveloperMenu").Item("ChangeEditmode").Enabled = Not m_HostInEditMode AndAlso IsSolutionDeveloper(True) AndAlso Not BusinessItem.m_InvalidDefinition
                        Catch

                        End Try
                        m_MyMenu.Item("DeveloperMenu").ShowPopUp()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' A right click opens the menu. A left press in edit mode selects the host. A centre drag
        ''' starts only when both the horizontal and the vertical splitter allow some feature, and
        ''' then all three splitters are marked pressed and repainted.
        ''' </summary>
        Private Sub m_CenterSplitter_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_CenterSplitter.MouseDown
            Try
                If e.Button = MouseButtons.Right Then
                    ShowMyMenu()
                Else
                    If m_Editmode Then SelectedControl = Me
                    If m_Current_AllowedHorizontalSplitterFeature = 0 OrElse m_Current_AllowedVerticalSplitterFeature = 0 Then
                    Else
                        m_ActiveSplitter = SplitterType.Center
                        m_HorizontalSplitterPressed = True
                        m_CenterSplitterPressed = True
                        m_VerticalSplitterPressed = True
                        m_HorizontalSplitter.Refresh()
                        m_VerticalSplitter.Refresh()
                    End If
                End If
            Catch ex As Exception

            End Try
        End Sub

        Private Sub m_CenterSplitter_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_CenterSplitter.MouseMove
            ' The move cursor appears only when both splitter directions allow a feature. Every
            ' mouse move is passed to MoveSplitter, whatever the button state.
            If m_Current_AllowedHorizontalSplitterFeature = 0 OrElse m_Current_AllowedVerticalSplitterFeature = 0 Then
                m_CenterSplitter.Cursor = Cursors.Default
            Else
                m_CenterSplitter.Cursor = Cursors.SizeAll
            End If
            MoveSplitter(e.X, e.Y)
        End Sub

        Private Sub m_CenterSplitter_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_CenterSplitter.MouseUp
            Try
                ' Only a drag that started on the centre splitter is ended here. Arrange runs on
                ' release only when m_ArrangeOnSize is off. The centre pressed flag is cleared in
                ' every case.
                If m_ActiveSplitter = SplitterType.Center Then
                    'Don't execute if not active.
                    m_ActiveSplitter = SplitterType.None
                    m_HorizontalSplitterPressed = False

                    m_VerticalSplitterPressed = False
                    m_HorizontalSplitter.Refresh()
                    m_VerticalSplitter.Refresh()
                    If Not m_ArrangeOnSize Then Arrange()
                End If
                m_CenterSplitterPressed = False
            Catch ex As Exception

            End Try
        End Sub
        Private Sub m_CenterSplitter_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles m_CenterSplitter.Paint
            If Not m_Draw Is Nothing Then
                Dim g As Graphics
                Dim s As SplitterState
                g = e.Graphics
                m_Draw.BackColor = Container.Backcolor
                m_Draw.StartSession(g, New Point, m_HorizontalSplitter.Size)
                ' When the splitter is not pressed, s keeps its default value. The splitter is
                ' painted through the skin using the container's back color.
                If m_CenterSplitterPressed Then
                    s = SplitterState.Pressed

                End If

                Me.Skin.ControlSkin.DrawSplitter(m_Draw, New Rectangle(New Point, m_CenterSplitter.Size), s, Nothing, False, False, SplitterDirection.Center)
                m_Draw.EndSession()
            End If
        End Sub


        Private Sub m_HorizontalSplitter_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles m_HorizontalSplitter.MouseDown
            Try
                If e.Button = MouseButtons.Right Then
                    ShowMyMenu()
                Else
                    If m_Editmode Then SelectedControl = Me

                    ' When minimize or maximize is allowed, a drag starts only from the handle or
                    ' from outside the splitter, and only if moving is allowed. A press elsewhere
                    ' just resets the cursor without starting a drag. Without either feature, any
                    ' press starts a drag.
                    If (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Minimize) = SplitterFeature.Minimize OrElse (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Maximize) = SplitterFeature.Maximize Then
                        If m_HorizontalSplitterArea = SplitterArea.SplitterHandle OrElse m_HorizontalSplitterArea = SplitterArea.OutSplitter Then
                            If Not (m_Current_AllowedHorizontalSplitterFeature And SplitterFeature.Move) = SplitterFeature.Move Then
                                Exit Sub
                            End If

                            m_ActiveSplitter = SplitterType.Horizontal
                        Else
                            m_HorizontalSplitter.Cursor = Cursors.Default
                        End If
                    Else
                        m_ActiveSplitter = SplitterType.Horizontal
                    End If

                    ' The pressed area is recorded in every case. The pressed look appears only
                    ' when some feature is allowed, and a press on the handle also tints the
                    ' centre splitter with the skin's pressed color.
                    m_SplitterAreaPressed = m_HorizontalSplitterArea
                    If Not m_Current_AllowedHorizontalSplitterFeature = 0 Then
                        m_HorizontalSplitterPressed = True
                        m_HorizontalSplitter.Refresh()
                        If m_SplitterAreaPressed = SplitterArea.SplitterHandle Then
                            m_CenterSplitter.BackColor = Me.Skin.ControlSkin.SplitterPressedColor
                        End If
                    End If
                End If
            Catch ex As Exception

            End Try

        End Sub

    End Class

End Namespace
