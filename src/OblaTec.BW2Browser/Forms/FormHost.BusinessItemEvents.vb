' Handles the events and helper work for a FormHost: choosing and swapping the business item it
' shows, building its box-and-splitter layout, painting the skin background, and labelling chain
' pages with control counts. When the ID source control's selection changes, the handler saves
' settings, checks that the current item may be left, and then creates or opens the new item.
' SetBusinessItem then closes the old item, records history, resets the bars and hooks the "Host"
' menu. IDSourceControlSetID writes the selection back under the m_SetSelectedID flag so that the
' change handler ignores its own echo. The shared state is m_BusinessItem, m_History,
' m_ControlNames and the box and container arrays.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.EventArgs
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Containers
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports Nortavex.Shared

Namespace Forms
    Partial Public Class FormHost
        Inherits Control
        Implements IScrollable

#Region "InteractiveCollectPageCounts"
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
        ''' <summary>
        ''' Builds the count text shown in a page caption. A TreeGrid with a positive TopCount caps
        ''' the text, so count 250 with TopCount 100 gives "100+", while count 50 gives "50". A zero
        ''' or negative count gives an empty string for every control type.
        ''' </summary>
        Private Function GetCommentForControl(ByVal control As Control, ByVal count As Integer) As String
            If TypeOf control Is TreeGrid Then
                With DirectCast(control, TreeGrid)
                    If Not count > 0 Then
                        Return String.Empty
                    Else
                        ' A TopCount of zero or less means no cap, so the plain count is returned.
                        If .TopCount > 0 AndAlso count > .TopCount Then
                            Return String.Format("{0}+", .TopCount)
                        Else
                            Return count.ToString()
                        End If
                    End If
                End With
            Else
                If count > 0 Then
                    Return count.ToString()
                End If
            End If
            Return String.Empty
        End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42105 ' Function doesn't return a value on all code paths

        ''' <summary>
        ''' The caption may already carry a suffix from an earlier call, so the last " (" part is
        ''' cut off first. "Sales (EU) (3)" becomes "Sales (EU)", and only then is the new comment
        ''' appended.
        ''' </summary>
        Private Sub UpdatePageCaption(ByVal page As Page, ByVal control As Control, ByVal comment As String)
            Dim currentCaption As String
            currentCaption = page.CurrentCaption
            Dim lastIndexOf As Integer
            lastIndexOf = currentCaption.LastIndexOf(" (")
            If lastIndexOf >= 0 Then currentCaption = currentCaption.Substring(0, lastIndexOf)
            Dim e As ControlEventArg
            ' The page's container gets a QueryPageCount event before the caption is set. A
            ' handler that sets Handled can replace both the base caption and the comment through
            ' the named arguments.
            e = New ControlEventArg("QueryPageCount", Nothing)
            e("Comment") = comment
            e("Page") = page
            e("CurrentCaption") = currentCaption
            e("Control") = control
            page.Container.RaisePreLayoutControlEvent(page.Container.Host, e)
            If e.Handled Then
                currentCaption = e.StringArgument("CurrentCaption")
                comment = e.StringArgument("Comment")
            End If
            ' An empty comment leaves the caption with no parentheses, so a page with no
            ' applicable controls shows only its base text.
            If comment <> "" Then currentCaption = currentCaption + String.Format(" ({0})", comment)
            page.CurrentCaption = currentCaption
        End Sub

        ''' <summary>
        ''' Fills PageControlCount and PageControls for chain-style hosts. Both dictionaries are
        ''' cleared first, so every other style leaves them empty. An exception part way through is
        ''' swallowed and leaves the counts as far as they got.
        ''' </summary>
        Private Sub CollectPageCounts()
            Try
                PageControlCount.Clear()
                PageControls.Clear()
                If m_Style <> FormHostStyle.Chain Then Return
                Dim controls As Control()
                controls = GetControls()
                For Each control As Control In controls
                    ' Only top-level controls count: a control inside another control
                    ' (ParentControl set) or one not placed on a page is skipped.
                    If control.Page IsNot Nothing AndAlso control.ParentControl Is Nothing AndAlso IsApplicableControl(control) Then

                        If PageControlCount.ContainsKey(control.Page) Then
                            PageControlCount(control.Page) = PageControlCount(control.Page) + 1
                        Else
                            PageControlCount(control.Page) = 1
                        End If
                        ' PageControls keeps the last applicable control met on each page. Earlier
                        ' ones are overwritten, so it holds a single control per page even when
                        ' the count is higher.
                        PageControls(control.Page) = control
                    End If
                Next

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Decides which controls count toward a page's caption number. Select Case True takes the
        ''' first type test that matches, so the order of the cases decides the result for a control
        ''' that matches more than one.
        ''' </summary>
        Private Function IsApplicableControl(ByVal control As Control) As Boolean
            ' Any control whose name starts with an underscore is excluded before its type is
            ' looked at.
            If control.Name.StartsWith("_") Then Return False
            Select Case True
                Case TypeOf control Is IPropertyControl
                    Return True
                Case TypeOf control Is FormHost
                    Return True
                Case TypeOf control Is TreeGrid
                    ' A TreeGrid counts unless its style is OLAP.
                    Return DirectCast(control, TreeGrid).Style <> TreeGrid.StyleTypes.OLAP
                Case TypeOf control Is ImageControl
                    Return True
                Case Else
                    Return False
            End Select
        End Function
#End Region

#Region "Properties and methods used by other parts of FormHost"
        ''' <summary>
        ''' Scans every value in m_ControlNames and returns the first Control whose GUID matches.
        ''' Values that are not Controls are skipped. An empty GUID, or no match, gives Nothing.
        ''' </summary>
        Private Function GetControlByGUID(ByVal GUID As String) As Control
            If GUID <> "" Then
                For Each de As KeyValuePair(Of String, Object) In m_ControlNames
                    If TypeOf (de.Value) Is Control AndAlso DirectCast(de.Value, Control).GUID = GUID Then Return DirectCast(de.Value, Control)
                Next
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Reacts to a new selection in the ID source control. The selection is ignored while
        ''' IDSourceControlSetID is writing it back, which stops that write from re-entering this
        ''' handler.
        ''' </summary>
        Private Sub m_IDSourceControl_SelectedItemIDChanged(ByVal sender As Control, ByVal NewID As Long) Handles m_IDSourceControl.SelectedItemIDChanged
            If Not m_SetSelectedID Then
                If m_BusinessItem IsNot Nothing Then WriteUserSettings()
                ' An ID of zero with an item showing means the selection was cleared, so the host
                ' is emptied and nothing is created or opened.
                If NewID = 0 AndAlso BusinessItem IsNot Nothing Then
                    SetBusinessItem(Nothing)
                    Return
                End If
                Dim NewItem As BusinessItem = Nothing
                Dim CreateItem = True
                Try
                    DeActivateChain()
                    ' The save check runs only when there is no item or the current item has a
                    ' class GUID. A refused save throws on purpose so that the catch below can put
                    ' the source selection back on the current item.
                    If m_BusinessItem Is Nothing OrElse m_BusinessItem.m_ClassGUID <> "" Then
                        If m_BusinessItem IsNot Nothing AndAlso Not m_BusinessItem.CheckSave() Then Throw New Exception
                    End If
                Catch ex As Exception
                    If m_BusinessItem IsNot Nothing Then IDSourceControlSetID(m_BusinessItem)
                    Return
                End Try
                ' Create modes compare the new ID with the current item's BusinessObject.ID, while
                ' open modes compare it with the item's own ID. This matches how
                ' IDSourceControlSetID chooses which ID to write back.
                Select Case m_IDSourceType
                    Case IDSourceType.CreateElseOpen
                        If BusinessItem IsNot Nothing AndAlso BusinessItem.BusinessObject.ID = NewID Then CreateItem = False
                        If CreateItem Then
                            ' CreateElseOpen tries creation only when the ID is a known business
                            ' object info. Otherwise it falls through to opening an item with that
                            ' ID.
                            If Container.App.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(NewID) Then
                                Try
                                    NewItem = Container.BusinessItem.CreateItem(NewID, CType(Nothing, Database.DBScript), False)
                                    ' Leaves the Select after a successful create so that the open
                                    ' attempt below is skipped.
                                    Exit Select
                                Catch secEx As BW2SecurityException
                                    TraceError(secEx)
                                    Exit Select
                                Catch ex As Exception
                                    ' Any other create failure is shown in a balloon. CreateItem
                                    ' is cleared, so the open attempt below does not run either.
                                    CreateItem = False
                                    BalloonBox(ex.Message, "", "msgbox2", Nothing, Nothing)
                                End Try
                            End If
                            If BusinessItem IsNot Nothing AndAlso BusinessItem.ID = NewID Then CreateItem = False
                            If CreateItem Then
                                Try
                                    NewItem = Container.BusinessItem.OpenItem(NewID, BusinessItem.OpenStyle.Normal, boi:=Nothing)
                                Catch ex As Exception
                                    ' Passes the caught exception to the current item's
                                    ' ExecuteAsInteractive by way of a lambda that rethrows it.
                                    ' When there is no current item, the null-conditional call
                                    ' skips this and the failure produces no message.
                                    BusinessItem?.ExecuteAsInteractive(Of IInteractive)(Sub(i) Throw ex, Me)
                                End Try
                            End If
                        End If
                    Case IDSourceType.Create
                        If BusinessItem IsNot Nothing AndAlso BusinessItem.BusinessObject.ID = NewID Then CreateItem = False
                        If CreateItem Then
                            Try
                                NewItem = Container.BusinessItem.CreateItem(NewID, CType(Nothing, Database.DBScript), False)
                            Catch ex As Exception
                                BusinessItem?.ExecuteAsInteractive(Of IInteractive)(Sub(i) Throw ex, Me)
                            End Try
                        End If
                    Case IDSourceType.Open
                        If BusinessItem IsNot Nothing AndAlso BusinessItem.ID = NewID Then CreateItem = False
                        If CreateItem Then
                            Try
                                NewItem = Container.BusinessItem.OpenItem(NewID, BusinessItem.OpenStyle.Normal, boi:=Nothing)
                            Catch ex As Exception
                                BusinessItem?.ExecuteAsInteractive(Of IInteractive)(Sub(i) Throw ex, Me)
                            End Try
                        End If
                    ' The BrowseLayout mode shows a layout directly, not an item, so NewItem stays
                    ' Nothing. The show step below is then skipped for this mode.
                    Case IDSourceType.BrowseLayout
                        If TypeOf BusinessItem Is BrowseLayoutItem AndAlso DirectCast(BusinessItem, BrowseLayoutItem).BrowseInfo IsNot Nothing AndAlso DirectCast(BusinessItem, BrowseLayoutItem).BrowseInfo.ID = NewID Then CreateItem = False
                        If CreateItem Then
                            Try
                                ShowBrowseLayout(NewID)
                            Catch ex As Exception
                                BusinessItem?.ExecuteAsInteractive(Of IInteractive)(Sub(i) Throw ex, Me)
                            End Try
                        End If
                    Case Else
                End Select
                ' If showing the new item fails, it is closed and the source selection goes back
                ' to the item that is still current. Errors from Close are ignored so that the
                ' reset still happens.
                If NewItem IsNot Nothing Then
                    Try
                        NewItem.Show(Me)
                    Catch ex As Exception
                        TraceError(ex)
                        Try
                            NewItem.Close()
                        Catch
                        End Try
                        IDSourceControlSetID(m_BusinessItem)
                    End Try
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes the current item's ID back into the ID source control without triggering a new
        ''' load, because m_SetSelectedID is held true during the write. A history entry marked
        ''' ToCreate writes the business object ID, and other entries write the item ID. If the
        ''' history pointer is out of range, the selection is left unchanged; a Nothing item always
        ''' writes 0.
        ''' </summary>
        Friend Sub IDSourceControlSetID(BItem As BusinessItem)
            If m_IDSourceControl Is Nothing Then Return
            m_SetSelectedID = True
            If BItem IsNot Nothing Then
                If m_History.m_ItemPointer >= 0 AndAlso m_History.m_ItemPointer < m_History.m_ItemCount Then
                    If m_History.m_Items(m_History.m_ItemPointer).ToCreate Then
                        m_IDSourceControl.SelectedItemID = BItem.BusinessObject.ID
                    Else
                        m_IDSourceControl.SelectedItemID = BItem.ID
                    End If
                End If
            Else
                m_IDSourceControl.SelectedItemID = 0
            End If
            m_SetSelectedID = False
        End Sub

        ''' <summary>
        ''' True only when an item is showing and its portal user is in the fixed role checked here.
        ''' </summary>
        Friend Function IsSolutionDeveloper(Optional ByVal editable As Boolean = True) As Boolean
            Return BusinessItem IsNot Nothing AndAlso BusinessItem.Portal.User.IsInRole("e9454279-6ebb-4c73-86db-0e23515a124c")
        End Function
#End Region

#Region "PictureBoxes"

        ''' <summary>
        ''' Rebuilds the layout for m_Style. Existing picture boxes are first removed from m_Inner
        ''' and disposed, so repeated calls do not stack boxes.
        ''' </summary>
        Private Sub SwitchFrames()
            Dim newPictureboxCount As Integer

            SetSplitterDefaultMinimums()
            If m_Boxes IsNot Nothing Then
                For i = 0 To m_Boxes.GetUpperBound(0)
                    If m_Boxes(i) IsNot Nothing Then
                        m_Inner.Controls.Remove(m_Boxes(i))
                        m_Boxes(i).Dispose()
                        m_Boxes(i) = Nothing
                    End If
                Next
            End If
            Select Case m_Style
                ' Styles 1 to 8 map to one, two, three or four boxes, with the splitters shown to
                ' suit. Any other style value gets no boxes and hides every splitter.
                Case (1)
                    newPictureboxCount = 1
                    m_CenterSplitter.Visible = False

                    m_VerticalSplitter.Visible = False

                    m_HorizontalSplitter.Visible = False
                Case (2), (3)
                    newPictureboxCount = 2
                    m_CenterSplitter.Visible = False


                    If m_Style = FormHostStyle.HorizontalDualBox Then
                        m_VerticalSplitter.Visible = False
                        m_HorizontalSplitter.Visible = True
                    Else
                        m_VerticalSplitter.Visible = True
                        m_HorizontalSplitter.Visible = False
                    End If
                Case (4), (5), (6), (7)
                    newPictureboxCount = 3
                    m_HorizontalSplitter.Visible = True
                    m_VerticalSplitter.Visible = True
                    m_CenterSplitter.Visible = True
                Case (8)
                    newPictureboxCount = 4
                    m_HorizontalSplitter.Visible = True
                    m_VerticalSplitter.Visible = True
                    m_CenterSplitter.Visible = True
                Case Else
                    newPictureboxCount = 0
                    Try
                        m_HorizontalSplitter.Visible = False
                        m_VerticalSplitter.Visible = False
                        m_CenterSplitter.Visible = False
                    Catch
                    End Try
            End Select

            ' Chain style uses one Containers object on m_Inner in place of per-box containers,
            ' whatever box count was worked out above. Leaving chain style clears and drops that
            ' object.
            If m_Style = FormHostStyle.Chain Then
                m_ChainContainers = New Containers(m_Inner, Me, Me.Application)
                m_ChainContainers.SetEditmode(m_Editmode)
            Else
                If m_ChainContainers IsNot Nothing Then
                    m_ChainContainers.Clear()
                    m_ChainContainers = Nothing
                End If
                m_ScrollV.Visible = False
                If newPictureboxCount = 0 Then
                    m_Boxes = Nothing
                    m_Containers = Nothing
                    m_CenterSplitter.Visible = False
                    m_VerticalSplitter.Visible = False
                    m_HorizontalSplitter.Visible = False
                Else
                    ' Each new box gets the shared background Paint handler and its own
                    ' ControlContainer. That container copies the current edit mode and forwards
                    ' its ControlEvent to ContainersControlEvent.
                    ReDim m_Boxes(newPictureboxCount - 1)
                    ReDim m_Containers(newPictureboxCount - 1)
                    For i = 0 To newPictureboxCount - 1
                        m_Boxes(i) = New BW2PictureBox()
                        AddHandler m_Boxes(i).Paint, New PaintEventHandler(AddressOf m_Box_Paint)
                        m_Inner.Controls.Add(m_Boxes(i))
                        m_Containers(i) = New ControlContainer(m_Boxes(i), Me, Me.Application)
                        m_Containers(i).Editmode = m_Editmode
                        AddHandler m_Containers(i).ControlEvent, New ControlContainer.ControlEventEventHandler(AddressOf ContainersControlEvent)
                    Next
                End If
            End If
            UpdateNavigator()
        End Sub

        ''' <summary>
        ''' Paints a box by drawing the form-wide skin background shifted by the box's offset from
        ''' CalculateOffset. It does nothing until the draw helper and the container's Box exist.
        ''' </summary>
        Private Sub m_Box_Paint(ByVal sender As Object, ByVal e As PaintEventArgs)
            If m_PictureBoxDraw Is Nothing Then Exit Sub
            If Me.Container.Box Is Nothing Then Exit Sub
            Dim pb As BW2PictureBox = DirectCast(sender, BW2PictureBox)
            Dim offset = CalculateOffset(pb)
            m_PictureBoxDraw.StartSession(e.Graphics, New Point(0, 0), pb.Size)
            Skin.ControlSkin.DrawFormBackground(m_PictureBoxDraw, GetForm.ClientRectangle, e.ClipRectangle, offset)
            m_PictureBoxDraw.EndSession()
        End Sub

        ''' <summary>
        ''' Paints the form background for m_Outer, shifted by m_Outer's offset within the form. It
        ''' needs the draw helper, the container's Box and m_Inner to exist.
        ''' </summary>
        Private Sub m_Outer_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles m_Outer.Paint
            If m_PictureBoxDraw Is Nothing Then Exit Sub
            If Me.Container.Box Is Nothing Then Exit Sub
            If m_Inner Is Nothing Then Exit Sub

            m_PictureBoxDraw.StartSession(e.Graphics, New Point(0, 0), m_Outer.Size)
            Dim offset = CalculateOffset(m_Outer)
            Skin.ControlSkin.DrawFormBackground(m_PictureBoxDraw, GetForm.ClientRectangle, e.ClipRectangle, offset)
            m_PictureBoxDraw.EndSession()
        End Sub

        ''' <summary>
        ''' Paints the form background for m_Inner in the same way, shifted by m_Inner's offset
        ''' within the form.
        ''' </summary>
        Private Sub m_Inner_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles m_Inner.Paint
            If m_PictureBoxDraw Is Nothing Then Exit Sub
            If Me.Container.Box Is Nothing Then Exit Sub
            m_PictureBoxDraw.StartSession(e.Graphics, New Point(0, 0), m_Inner.Size)
            Dim offset = CalculateOffset(m_Inner)
            Skin.ControlSkin.DrawFormBackground(m_PictureBoxDraw, GetForm.ClientRectangle, e.ClipRectangle, offset)
            m_PictureBoxDraw.EndSession()
        End Sub

        ''' <summary>
        ''' Adds the control's location to the location of each ancestor except the topmost, whose
        ''' own position is left out. A box at (10,5) in a panel at (3,20) in a panel at (0,30) on
        ''' the form gives (13,55).
        ''' </summary>
        Protected Function CalculateOffset(ByVal pb As BW2PictureBox) As Point
            Dim offsetX = pb.Location.X
            Dim offsetY = pb.Location.Y

            Dim parent As System.Windows.Forms.Control = pb.Parent
            Do While parent IsNot Nothing
                If parent.Parent IsNot Nothing Then
                    offsetX += parent.Location.X
                    offsetY += parent.Location.Y
                End If

                parent = parent.Parent
            Loop

            Return New Point(offsetX, offsetY)
        End Function
#End Region

#Region "Clear Containers, reset properties"
        ''' <summary>
        ''' Empties the containers for the current style and resets the per-item state.
        ''' m_ControlNames is replaced with a new dictionary that ignores case. The end buttons are
        ''' dropped, the scroll bars go back to 0 and m_CellStatusBar is set to -1.
        ''' </summary>
        Friend Sub Clear()
            If m_Style = FormHostStyle.Chain Then
                If m_ChainContainers IsNot Nothing Then
                    m_ChainContainers.Clear()
                End If
            Else
                If m_Containers IsNot Nothing Then
                    For i = 0 To m_Containers.GetUpperBound(0)
                        m_Containers(i).Clear()
                    Next
                End If
            End If
            m_ControlNames = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
            If m_ActionHistoryBar IsNot Nothing Then m_ActionHistoryBar.Clear()
            If ScrollH IsNot Nothing Then ScrollH.Value = 0
            If ScrollV IsNot Nothing Then ScrollV.Value = 0
            m_ButtonOK = Nothing
            m_ButtonCancel = Nothing
            m_ButtonNone = Nothing
            m_CellStatusBar = -1
        End Sub
#End Region

#Region "FormHost Properties"
        ''' <summary>
        ''' Renaming the host repaints it, but only while the hosting form is in edit mode.
        ''' </summary>
        Private Sub FormHost_PropertyChanged(ByVal sender As Control, ByVal PropertyName As String) Handles Me.PropertyChanged
            If PropertyName = "Name" Then
                If Container.Host IsNot Nothing AndAlso Container.Host.Editmode Then Paint()
            End If
        End Sub

#End Region

#Region "SwitchEndButtons"
        ''' <summary>
        ''' Each end button sets the matching DialogResult on the current item, and does nothing
        ''' when no item is showing.
        ''' </summary>
        Private Sub m_ButtonOK_Click(ByVal sender As Control) Handles m_ButtonOK.Click
            If m_BusinessItem IsNot Nothing Then m_BusinessItem.DialogResult = BusinessItem.BW2DialogResult.OK
        End Sub

        Private Sub m_ButtonCancel_Click(ByVal sender As Control) Handles m_ButtonCancel.Click
            If m_BusinessItem IsNot Nothing Then m_BusinessItem.DialogResult = BusinessItem.BW2DialogResult.Cancel
        End Sub

        Private Sub m_ButtonNone_Click(ByVal sender As Control) Handles m_ButtonNone.Click
            If m_BusinessItem IsNot Nothing Then m_BusinessItem.DialogResult = BusinessItem.BW2DialogResult.None
        End Sub

#End Region

#Region "SetBusinessItem"
        ''' <summary>
        ''' Replaces the shown item and returns False if the old one cannot be left. The old item's
        ''' settings are saved, its save is checked, it is analysed into history and then closed, in
        ''' that order. If the save check or Close refuses, the incoming item is detached from this
        ''' host and closed, and the old item stays.
        ''' </summary>
        Public Function SetBusinessItem(ByRef NewItem As BusinessItem, Optional controlDataProvider As IControlDataProvider = Nothing) As Boolean
            If m_BusinessItem IsNot Nothing Then
                SaveUserSettings()

                If Not m_BusinessItem.CheckSave() Then
                    If NewItem IsNot Nothing Then
                        NewItem.m_Host = Nothing
                        NewItem.Close()
                    End If
                    Return False
                End If
                m_History.Analyze(m_BusinessItem)

                If Not m_BusinessItem.Close() Then
                    If NewItem IsNot Nothing Then
                        NewItem.m_Host = Nothing
                        NewItem.Close()
                    End If
                    Return False
                End If
            End If
            Clear()
            m_BusinessItem = NewItem
            m_controlDataProvider = controlDataProvider
            ' With no data provider given, the item itself becomes the provider. This is Nothing
            ' when the host is being emptied.
            If controlDataProvider Is Nothing Then m_controlDataProvider = m_BusinessItem
            If NewItem IsNot Nothing Then
                Try
                    ' The outer host's Runtime_ValidationRuleSQL value is copied onto the new
                    ' item, and the property is added first if it is missing. Errors here are
                    ' ignored so that they cannot stop the swap.
                    If Container IsNot Nothing AndAlso Container.Host IsNot Nothing AndAlso Container.Host.BusinessItem IsNot Nothing AndAlso Container.Host.BusinessItem.Properties.Exists("Runtime_ValidationRuleSQL") Then
                        If Not NewItem.Properties.Exists("Runtime_ValidationRuleSQL") Then
                            NewItem.Properties.Add("Runtime_ValidationRuleSQL", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
                        End If
                        NewItem.Properties("Runtime_ValidationRuleSQL").Value = Container.Host.BusinessItem.Properties("Runtime_ValidationRuleSQL").Value
                    End If
                Catch
                End Try
            End If
            Try
                m_Toolbar.NewItem()
                m_StartBar.NewItem()
                m_StatusBar.NewItem()
            Catch
            End Try
            If Not TypeOf Me Is ExtendedFormHost Then
                m_StatusBar.Visible = False
            End If
            ' The handler is taken off the previous menu before one is added to the new menu, so a
            ' reused "Host" menu never raises the click twice.
            If m_MyMenu IsNot Nothing Then RemoveHandler m_MyMenu.OnClick, AddressOf m_MyMenuOnClick
            If m_BusinessItem IsNot Nothing Then

                ' The developer submenu is added only when the "Host" menu is first created. A
                ' menu that already exists is reused as it stands.
                If m_BusinessItem.Menus.KeyExists("Host") Then
                    m_MyMenu = m_BusinessItem.Menus("Host")
                Else
                    m_MyMenu = m_BusinessItem.Menus.Add("Host")
                    If IsSolutionDeveloper Then
                        m_MyDevMenu = m_MyMenu.Add("DeveloperMenu", "Developer Menu")
                        m_MyDevMenu.Add("ChangeEditmode", "EnterEditmode", "editlayout", "")
                        m_MyDevMenu.Add("OpenBusinessObject", "OpenBusinessObject", "Edit", "")
                    End If
                End If
                AddHandler m_MyMenu.OnClick, AddressOf Me.m_MyMenuOnClick
                ' Only a non-empty item is pushed onto history. Emptying the host records nothing.
                m_History.Push(m_BusinessItem)
            End If
            LoadSettings()
            If m_Outer IsNot Nothing Then
                ' The outer panel is shown only when the host is visible and not hidden.
                If Not Hidden() AndAlso Me.Visible Then
                    m_Outer.Visible = True
                Else
                    m_Outer.Visible = False
                End If
            End If
            UpdateNavigator()
            Return True
        End Function
#End Region

#Region "BusinessItem events"
        ''' <summary>
        ''' After the first save of a new item, properties are reloaded. Each InputControl with
        ''' AutoTrackDefaults stores its value as a user default under "PropertyDefault." plus the
        ''' property name. Every step is wrapped in one Try, so a failure stops the loop and the
        ''' visibility check, and the error is not reported.
        ''' </summary>
        Private Sub m_BusinessItem_AfterSave(sender As BusinessItem) Handles m_BusinessItem.AfterSave
            Try
                If m_BusinessItem.IsJustCreated Then
                    m_BusinessItem.Properties.GetProperties()
                    For Each de In ControlNames
                        If TypeOf (de.Value) Is InputControl Then
                            Dim propName = DirectCast(de.Value, InputControl).PropertyName
                            If m_BusinessItem.Properties.Exists(propName) AndAlso DirectCast(de.Value, InputControl).AutoTrackDefaults Then
                                Dim pr = m_BusinessItem.Properties(propName)
                                ' An empty value removes the stored default, so the next new item
                                ' gets no preset for that property.
                                If pr.Value Is Nothing OrElse pr.DisplayValue("", "") = "" Then
                                    UserSettings.RemoveValue("PropertyDefault." & propName)
                                Else
                                    ' Each type is stored in a plain form: integers and IDs as
                                    ' Long, colours as their ARGB integer, decimals as Double,
                                    ' strings as display text and GUIDs as text or "". Data types
                                    ' not listed here store nothing.
                                    Select Case pr.DataType
                                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, BusinessProperty.BusinessPropertyDataTypeEnum.tID
                                            UserSettings.SetValue("PropertyDefault." & propName, CLng(pr.Value))
                                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean
                                            UserSettings.SetValue("PropertyDefault." & propName, CBool(pr.Value))
                                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tColor
                                            UserSettings.SetValue("PropertyDefault." & propName, DirectCast(pr.Value, Color).ToArgb())
                                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
                                            UserSettings.SetValue("PropertyDefault." & propName, CDate(pr.Value))
                                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tDecimal
                                            UserSettings.SetValue("PropertyDefault." & propName, CDbl(pr.Value))
                                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tString
                                            UserSettings.SetValue("PropertyDefault." & propName, pr.DisplayValue("", ""))

                                        Case BusinessProperty.BusinessPropertyDataTypeEnum.tGUID
                                            UserSettings.SetValue("PropertyDefault." & propName, If(CStr(pr.Value), ""))
                                    End Select
                                End If
                            End If

                        End If
                    Next

                    ' Visibility is checked again because saved values can change which controls
                    ' apply. A Container checks its own visibility, while chain style asks the
                    ' Containers object.
                    If m_Style <> FormHostStyle.Chain Then
                        If TypeOf Me.Container Is Container Then
                            DirectCast(Me.Container, Container).CheckVisibility()
                        End If
                    Else
                        Me.Containers.CheckVisibility()
                    End If
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' The Navigator button goes at position 0 only for chain style with the navigator shown.
        ''' In every other case, an existing Navigator button is removed.
        ''' </summary>
        Private Sub m_BusinessItem_FillToolBar(sender As BusinessItem) Handles m_BusinessItem.FillToolBar
            If m_Style = FormHostStyle.Chain AndAlso m_ShowNavigator Then
                Try
                    ToolBar.AddAtPosition(m_MyMenu("Navigator"), 0, False, 0)
                    UpdateNavigatorDisplay()
                Catch
                End Try
            Else
                If ToolBar.Exists("Navigator") Then
                    ToolBar("Navigator").Remove()
                End If
            End If
        End Sub

#End Region


    End Class
End Namespace
