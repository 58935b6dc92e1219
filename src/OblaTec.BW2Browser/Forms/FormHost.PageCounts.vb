' Lays out and drives a form host control. It keeps split-pane positions within minimum sizes,
' forwards history-bar calls through Application.Invoke, handles mouse input for a draggable
' navigator strip and a preview area, and keeps expander captions showing how much data each
' single-control page holds. Page counts come in two passes. UpdatePageCountsByControl first fills
' captions from values known locally and, for a full pass, queues COUNT(*) queries built by
' GetControlSQLForCount. The asynchronous results are then gathered in m_UPC_Tables and applied by
' UpdatePageCountsByTable once the flagged last result arrives. The navigator drag state is shared
' across MouseDown, MouseMove and MouseUp through m_MouseDownOnNavigatorSplitter and
' m_MouseDownOffsetX.
Imports OblaTec.BW2Global.Communicator
Imports OblaTec.BW2Browser.Tools
Imports System.Drawing.Drawing2D

Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls

Namespace Forms
Partial Public Class FormHost
    Inherits Control
    Implements IScrollable

    ''' <summary>
    ''' Returns the container at Index for non-Chain styles, and Nothing when the lookup throws (for
    ''' example, an index out of range). For Chain style the function falls through and returns
    ''' Nothing, the default for a reference type.
    ''' </summary>
    Friend Function GetContainer(ByVal Index As Integer) As ControlContainer
        If m_style <> FormHostStyle.Chain Then
            Try
                Return m_Containers(Index)
            Catch
                Return Nothing
            End Try
        End If
    End Function 'GetContainer

    ''' <summary>
    ''' Hands the previous container to the Containers collection and returns whatever its Add
    ''' produces.
    ''' </summary>
    Public Function AddContainer(ByVal Previous As Container) As Container
        Return Containers.Add(Previous)
    End Function


#Region "Splitter"

#Region "Properties"

    ' The getter is joined to the setter in FormHost.Splitters.vb (one property); this read-only
    ' piece is left out of the build.
#If FORMHOST_FIELDS_REPEATED Then
    Public ReadOnly Property AllowedSplitterFeature(ByVal splitterDirection As Skin.SplitterDirection) As Skin.SplitterFeature
        Get
            ' Each direction is tested as a bit flag, so a value carrying both bits resolves to
            ' the horizontal feature first.
            If (splitterDirection And Skin.SplitterDirection.Horizontal) = Skin.SplitterDirection.Horizontal Then
                Return m_Current_AllowedHorizontalSplitterFeature
            ElseIf (splitterDirection And Skin.SplitterDirection.Vertical) = Skin.SplitterDirection.Vertical Then
                Return m_Current_AllowedVerticalSplitterFeature
            End If
        End Get
    End Property
#End If

    ''' <summary>
    ''' Read by SetSplitterMinimums when no fixed X position is set: True applies the configured
    ''' minimum width to the second (right) pane, False to the first.
    ''' </summary>
    Public Property SplitterDockRight As Boolean
        Get
            Return m_SplitterDockRight
        End Get
        Set(value As Boolean)
            m_SplitterDockRight = value
        End Set
    End Property

    ''' <summary>
    ''' Read by SetSplitterMinimums when no fixed Y position is set: True applies the configured
    ''' minimum height to the second (bottom) pane, False to the first.
    ''' </summary>
    Public Property SplitterDockBottom As Boolean
        Get
            Return m_SplitterDockBottom
        End Get
        Set(value As Boolean)
            m_SplitterDockBottom = value
        End Set
    End Property

#End Region


#Region "Private Methods"

    ''' <summary>
    ''' Fills in splitter positions that are still 0. A non-negative fixed position
    ''' (m_SplitterPosSetX/Y) wins; otherwise 150 pixels is used. The second pane's width and height
    ''' are then derived as the remainder of the inner client size. Example: inner width 800 with no
    ''' fixed X gives position 150 and width 650.
    ''' </summary>
    Private Sub SetSplitterDefaultMinimums()

        'Replace values of 0
        If m_SplitterPosX = 0 Then
            If m_SplitterPosSetX >= 0 Then
                m_SplitterPosX = m_SplitterPosSetX
            Else
                m_SplitterPosX = 150
            End If
        End If

        If m_SplitterPosY = 0 Then
            If m_SplitterPosSetY >= 0 Then
                m_SplitterPosY = m_SplitterPosSetY
            Else
                m_SplitterPosY = 150
            End If
        End If


        m_SplitterWidth = m_Inner.ClientSize.Width - m_SplitterPosX
        m_SplitterHeight = m_Inner.ClientSize.Height - m_SplitterPosY

    End Sub

    ''' <summary>
    ''' Clamps both splitters in a fixed order: defaults for zero positions, then the lower limit
    ''' for the first pane, then the upper limit for the second pane, then the derived sizes are
    ''' recomputed, and finally the maximized states override everything.
    ''' </summary>
    Private Sub SetSplitterMinimums()

        SetSplitterDefaultMinimums()

        Dim newInnerSizeWidth As Integer = m_Inner.ClientSize.Width - (2 * m_BorderSize)
        Dim newInnerSizeHeight As Integer = m_Inner.ClientSize.Height - (2 * m_BorderSize)


        ' Both panes start at m_DefaultMinSize and are only narrowed or widened by the rules
        ' below.
        Dim minWidthOne As Integer = m_DefaultMinSize, minHeightOne As Integer = m_DefaultMinSize
        Dim minWidthTwo As Integer = m_DefaultMinSize, minHeightTwo As Integer = m_DefaultMinSize

        ' A negative fixed position means the splitter is free, so the configured minimum goes to
        ' the docked side. A non-negative fixed position drops every width minimum to 0, so the
        ' clamps below never move a fixed splitter.
        If m_SplitterPosSetX < 0 Then
            If m_SplitterDockRight Then
                minWidthTwo = m_SplitterMinWidth
            Else
                minWidthOne = m_SplitterMinWidth
            End If

        Else
            minWidthOne = 0
            minWidthTwo = 0
        End If

        ' The same rule for heights, using m_SplitterDockBottom to choose the protected pane.
        If m_SplitterPosSetY < 0 Then
            If m_SplitterDockBottom Then
                minHeightTwo = m_SplitterMinHeight
            Else
                minHeightOne = m_SplitterMinHeight
            End If

        Else
            minHeightOne = 0
            minHeightTwo = 0
        End If

        ' A minimized horizontal splitter collapses the first pane to its minimum width, whatever
        ' its current position.
        If m_HorizontalSplitterState = SplitterState.Minimized Then
            m_SplitterPosX = minWidthOne
            m_SplitterWidth = m_Inner.ClientSize.Width - m_SplitterPosX
        ElseIf m_SplitterPosX < minWidthOne Then
            m_SplitterPosX = minWidthOne
            m_SplitterWidth = m_Inner.ClientSize.Width - m_SplitterPosX
        End If

        If m_VerticalSplitterState = SplitterState.Minimized Then
            ' A minimized vertical splitter is moved up by half its thickness so that half of it
            ' sits above the top edge. Example: size 8 gives position -4, and the second pane's
            ' height becomes the inner height plus 4.
            m_SplitterPosY = 0 - (m_VerticalSplitterSize \ 2)
            m_SplitterHeight = m_Inner.ClientSize.Height - m_SplitterPosY
        ElseIf m_SplitterPosY < minHeightOne Then
            m_SplitterPosY = minHeightOne
            m_SplitterHeight = m_Inner.ClientSize.Height - m_SplitterPosY
        End If


        ' The upper clamp runs only when no layout is in progress, the outer panel is visible and
        ' the inner area minus borders is non-negative. With a client width of 0, the clamp would
        ' otherwise push the position to -minWidthTwo. Example: client width 600, minWidthTwo 100
        ' and position 550 give 500.
        If (Not m_SettingLayout) AndAlso (m_Outer.Visible) AndAlso (newInnerSizeWidth >= 0) AndAlso (newInnerSizeHeight >= 0) Then
            If m_SplitterPosX > m_Inner.ClientSize.Width - minWidthTwo Then
                m_SplitterPosX = m_Inner.ClientSize.Width - minWidthTwo
            End If

            If m_SplitterPosY > m_Inner.ClientSize.Height - minHeightTwo Then
                m_SplitterPosY = m_Inner.ClientSize.Height - minHeightTwo
            End If
        End If

        ' Recomputed after all clamps so the pane sizes always match the final positions.
        m_SplitterWidth = m_Inner.ClientSize.Width - m_SplitterPosX
        m_SplitterHeight = m_Inner.ClientSize.Height - m_SplitterPosY

        ' Maximized places the splitter at the control's own width minus half the splitter's
        ' width, and measures the remaining pane against the outer panel.
        If m_HorizontalSplitterState = SplitterState.Maximized Then
            m_SplitterPosX = Size.Width - m_HorizontalSplitter.Width \ 2
            m_SplitterWidth = m_Outer.Size.Width - m_SplitterPosX
        End If

        If m_VerticalSplitterState = SplitterState.Maximized Then
            m_SplitterPosY = Size.Height - m_VerticalSplitter.Height \ 2
            m_SplitterHeight = m_Outer.Size.Height - m_SplitterPosY
        End If
    End Sub

#End Region

#End Region

#Region "Navigator"

    ''' <summary>
    ''' The bar is only touched inside the lambda passed to Application.Invoke. When Application is
    ''' Nothing the whole call is skipped.
    ''' </summary>
    Public Sub AddHistoryEntry(ByVal Key As String, ByVal Text As String, Optional ByVal PictureName As String = "msgbox1", Optional ByVal OpenItemID As Int64 = 0, Optional ByVal TooltipText As String = "", Optional ByVal HideOnClick As Boolean = False, Optional ByVal AutoHideAfter As Integer = 0, Optional ByVal OwnerItemID As Int64 = 0)
        Application?.Invoke(Sub() m_ActionHistoryBar.AddHistoryEntry(Key, Text, PictureName, OpenItemID, TooltipText, HideOnClick, AutoHideAfter, OwnerItemID), Nothing)
    End Sub

    ''' <summary>
    ''' Same as the String overload, but the message is translated inside the invoked lambda, just
    ''' before it reaches the bar.
    ''' </summary>
    Public Sub AddHistoryEntry(ByVal Key As String, ByVal Text As Nortavex.LocalizableMessage, Optional ByVal PictureName As String = "msgbox1", Optional ByVal OpenItemID As Int64 = 0, Optional ByVal TooltipText As String = "", Optional ByVal HideOnClick As Boolean = False, Optional ByVal AutoHideAfter As Integer = 0, Optional ByVal OwnerItemID As Int64 = 0)
        Application?.Invoke(Sub() m_ActionHistoryBar.AddHistoryEntry(Key, LocalizableMessageTranslator.Translate(Text), PictureName, OpenItemID, TooltipText, HideOnClick, AutoHideAfter, OwnerItemID), Nothing)
    End Sub

    Public Sub RemoveHistoryEntry(ByVal key As String)
        Application?.Invoke(Sub() m_ActionHistoryBar.RemoveHistoryEntry(key), Nothing)
    End Sub

    ''' <summary>
    ''' The answer is written into the captured local by the invoked lambda, so it stays False when
    ''' Application is Nothing.
    ''' </summary>
    Public Function HasHistoryEntry(ByVal key As String) As Boolean
        Dim res As Boolean = False
        Application?.Invoke(Sub() res = m_ActionHistoryBar.HasHistoryEntry(key), Nothing)
        Return res
    End Function

    Public Sub SetHistoryEntryToolTipText(ByVal key As String, ByVal text As String)
        Application?.Invoke(Sub() m_ActionHistoryBar.SetHistoryEntryToolTipText(key, text), Nothing)
    End Sub

    Public Sub SetHistoryEntryCurrentText(ByVal key As String, ByVal text As String)
        Application?.Invoke(Sub() m_ActionHistoryBar.SetHistoryEntryCurrentText(key, text), Nothing)
    End Sub

    Public ReadOnly Property History As History
        Get
            Return m_History
        End Get
    End Property

    ''' <summary>
    ''' The bar is shown only when it holds items and is enabled or the host is in edit mode.
    ''' Showing it calls OnResize and Arrange so the rest of the layout makes room before the bar
    ''' repaints.
    ''' </summary>
    Private Sub m_ActionHistoryBar_DataLoaded(ByVal sender As ActionHistoryBar) Handles m_ActionHistoryBar.DataLoaded

        If sender.ItemCount > 0 Then
            If m_ActionHistoryBarVisible OrElse Editmode Then
                sender.Visible = True
                OnResize(Position, Size)
                Arrange()
                sender.Refresh()
            Else
                sender.Visible = False
            End If
        Else
            sender.Visible = False
        End If

    End Sub

#End Region


    ''' <summary>
    ''' Detaches SyncOuterInner so the disposed inner panel no longer calls back into the host.
    ''' </summary>
    Private Sub m_Inner_Disposed(ByVal sender As Object, ByVal e As EventArgs) Handles m_Inner.Disposed
        RemoveHandler m_Inner.BackColorChanged, AddressOf SyncOuterInner
    End Sub

    ''' <summary>
    ''' A right click opens the host's menu; any other button selects the host while in edit mode.
    ''' Exceptions are swallowed so a click never surfaces an error.
    ''' </summary>
    Private Sub m_Inner_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_Inner.MouseDown
        Try
            If e.Button = System.Windows.Forms.MouseButtons.Right Then
                ShowMyMenu()
            Else
                If m_Editmode Then
                    SelectedControl = Me
                End If
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A left press in the 8-pixel band just left of m_LeftOffset (measured inside the border)
    ''' starts a navigator drag. The offset from the band's edge is stored so the splitter does not
    ''' jump. Example: border 2, left offset 200 and a click at x 197 fall in the band, so the grab
    ''' offset is -5.
    ''' </summary>
    Private Sub m_Outer_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_Outer.MouseDown
        Try
            If e.Button = System.Windows.Forms.MouseButtons.Right Then
                ShowMyMenu()
            ElseIf (e.Button = System.Windows.Forms.MouseButtons.Left) _
                AndAlso (e.X - m_BorderSize >= m_LeftOffset - 8) _
                AndAlso (e.X - m_BorderSize < m_LeftOffset) Then
                m_MouseDownOnNavigatorSplitter = True
                m_MouseDownOffsetX = e.X - m_BorderSize - m_LeftOffset
            Else
                If m_Editmode Then
                    SelectedControl = Me
                End If

            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' While dragging, the new offset is mouse x minus the grab offset minus the border, and
    ''' anything under 30 snaps to 0, hiding the navigator. When not dragging, the cursor changes
    ''' over the same 8-pixel band.
    ''' </summary>
    Private Sub m_Outer_MouseMove(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_Outer.MouseMove
        Try
            Container.ToolTipTextDeActivate()
            If m_MouseDownOnNavigatorSplitter Then
                m_LeftOffset = e.X - m_MouseDownOffsetX - m_BorderSize
                If m_LeftOffset < 30 Then m_LeftOffset = 0
                UpdateNavigatorDisplay()
            Else
                If (e.X - m_BorderSize >= m_LeftOffset - 8) AndAlso (e.X - m_BorderSize < m_LeftOffset) Then
                    m_Outer.Cursor = Cursors.VSplit
                Else
                    m_Outer.Cursor = Cursors.Default
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moving over the inner panel also closes any tooltip shown by the container.
    ''' </summary>
    Private Sub m_Inner_MouseMove(sender As Object, e As MouseEventArgs) Handles m_Inner.MouseMove
        Try
            Container.ToolTipTextDeActivate()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' With a preview pane present, wheel input over the area right of the inner panel sets the
    ''' vertical step to 0; everywhere else the step is 10.
    ''' </summary>
    Private Sub m_Outer_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_Outer.MouseWheel
        If m_Preview IsNot Nothing Then
            If (e.X > m_Inner.Width) And (e.X < m_Outer.Width) Then
                m_ScrollV.ValueStep = 0
            Else
                m_ScrollV.ValueStep = 10
            End If
        End If

    End Sub

    ''' <summary>
    ''' Records the host as the control under the mouse.
    ''' </summary>
    Private Sub m_Inner_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles m_Inner.MouseEnter
        Try
            m_MouseOverControl = Me
        Catch ex As Exception
        End Try
    End Sub

    Private Sub m_Outer_MouseEnter(ByVal sender As Object, ByVal e As EventArgs) Handles m_Outer.MouseEnter
        Try
            m_MouseOverControl = Me
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' On release the offset is recomputed from the final x. Below 20 it collapses to 0 without
    ''' touching m_ObjectLeftOffset, so the last open width survives for the Navigator menu toggle.
    ''' </summary>
    Private Sub m_Outer_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles m_Outer.MouseUp
        Try

            If m_MouseDownOnNavigatorSplitter Then
                m_MouseDownOnNavigatorSplitter = False
                m_LeftOffset = e.X - m_BorderSize - m_MouseDownOffsetX
                If m_LeftOffset < 20 Then
                    m_LeftOffset = 0
                Else
                    m_ObjectLeftOffset = m_LeftOffset
                End If
                UpdateNavigatorDisplay()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Resetting to Nothing drops any VSplit cursor left from hovering the splitter band.
    ''' </summary>
    Private Sub m_Outer_MouseLeave(ByVal sender As Object, ByVal e As EventArgs) Handles m_Outer.MouseLeave
        Try
            m_Outer.Cursor = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' In non-Chain style the inner panel simply fills the outer one. In Chain style with a
    ''' preview, the inner panel is narrowed by m_RightOffset and the preview takes the remaining
    ''' width, offset 4 pixels and shifted up by the toolbar height. Without a preview, the
    ''' navigator fills the strip left of the inner panel. Example: left offset 200 and border 2
    ''' give a navigator width of 200-8-2-4 = 186.
    ''' </summary>
    Protected Sub m_Outer_Resize(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Me.Disposed Then Exit Sub
            If m_style <> FormHostStyle.Chain Then
                m_Inner.Size = m_Outer.ClientSize
            Else
                If m_Preview IsNot Nothing Then
                    m_Inner.Width = m_Outer.ClientSize.Width - m_RightOffset
                    m_Inner.Location = New System.Drawing.Point(0, m_Inner.Location.Y)
                    m_Preview.Size = New System.Drawing.Size(m_Outer.Width - m_Inner.Width, Size.Height - m_ActionHistoryBar.Size.Height - 8)
                    m_Preview.Position = New System.Drawing.Point(m_Inner.Width + 4, -m_Toolbar.Size.Height)
                Else
                    m_Inner.Width = m_Outer.ClientSize.Width - m_LeftOffset
                    m_Inner.Location = New System.Drawing.Point(m_LeftOffset, m_Inner.Location.Y)


                    m_Navigator.Location = New System.Drawing.Point(m_BorderSize + 4, m_Inner.Location.Y + 4)
                    m_Navigator.Size = New System.Drawing.Size(m_LeftOffset - 8 - m_BorderSize - 4, m_Outer.ClientSize.Height - 8)
                End If

            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Heights are computed before the scrollbar is sized, then the containers are arranged.
    ''' Heights are computed once more so they reflect the arranged layout.
    ''' </summary>
    Protected Sub m_Inner_Resize(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If Containers IsNot Nothing Then Containers.RecomputeHeights()
            CalcScrollVertical()
            If Containers IsNot Nothing Then Containers.Arrange()
            If Containers IsNot Nothing Then Containers.RecomputeHeights()
        Catch

        End Try

    End Sub


    ''' <summary>
    ''' Dispatches on the menu item's Key; keys other than the three handled here are ignored.
    ''' </summary>
    Private Sub m_MyMenuOnClick(sender As OblaTec.BW2Browser.Tools.MenuItem, Button As System.Windows.Forms.MouseButtons)
        If m_MyMenu Is Nothing Then Exit Sub
        If sender.Key = "ChangeEditmode" Then
            If (Container IsNot Nothing) AndAlso (Container.BusinessItem IsNot Nothing) Then
                ' With newvalue fixed to True, the item requests edit mode. On failure the host is
                ' set back with the opposite value, and a caption is shown together with the
                ' exception message looked up as a caption key.
                Dim newvalue As Boolean = True


                ' For non-developers, the refusal is raised as a BW2SecurityException inside
                ' ExecuteAsInteractive rather than thrown here directly.
                If Not BusinessItem.Portal.User.IsSolutionDeveloper Then
                    BusinessItem.ExecuteAsInteractive(Sub(i As IInteractive) Throw New BW2SecurityException("no write permission"), Me)
                Else
                    Try
                        SetEditmode(newvalue)
                    Catch ex As Exception
                        TraceError(ex)
                        SetEditmode(Not newvalue)

                        Dim msg As String
                        If newvalue Then
                            msg = BusinessItem.GetCaptionByKey("UnableEnterEditmode")
                        Else
                            msg = BusinessItem.GetCaptionByKey("UnableLeaveEditmode")
                        End If

                        BusinessItem.ShowInformation(msg & ": " & BusinessItem.GetCaptionByKey(ex.Message))
                    End Try
                End If

            End If
        ElseIf sender.Key = "OpenBusinessObject" Then
            ' An external solution opens only for its owner; other users get the same security
            ' exception. A solution developer can open the object's definition unless it is
            ' flagged invalid.
            If m_BusinessItem.BusinessSolution.Type = Infos.BusinessSolutionInfo.BusinessSolutionType.External AndAlso Not m_BusinessItem.BusinessSolution.IsSolutionOwner(BusinessItem.Portal.User.GUID) Then
                BusinessItem.ExecuteAsInteractive(Sub(i As IInteractive) Throw New BW2SecurityException("no write permission"), Me)
            ElseIf IsSolutionDeveloper(True) Then
                If Not m_BusinessItem.m_InvalidDefinition Then
                    m_BusinessItem.OpenItem(m_BusinessItem.BusinessObject.ID).Show()
                End If
            End If


        ElseIf sender.Key = "Navigator" Then
            ' Toggles the navigator. From 0 it restores the remembered width and refreshes the
            ' navigator's content; otherwise it stores the current width and collapses. The menu
            ' check mark mirrors the result.
            If m_LeftOffset = 0 Then
                m_LeftOffset = m_ObjectLeftOffset
                UpdateNavigator()
            Else
                m_ObjectLeftOffset = m_LeftOffset
                m_LeftOffset = 0

            End If

            sender.Checked = m_LeftOffset > 0
            UpdateNavigatorDisplay()
        End If
    End Sub

#Region "Container Control Events"

    ''' <summary>
    ''' Events from chained containers are re-raised as the host's own ControlEvent.
    ''' </summary>
    Private Sub m_ChainContainers_ControlEvent(ByVal sender As Control, ByVal e As BW2Browser.Forms.ControlEventArg) Handles m_ChainContainers.ControlEvent
        ContainersControlEvent(sender, e)
    End Sub

    Friend Sub ContainersControlEvent(ByVal sender As Control, ByVal e As BW2Browser.Forms.ControlEventArg)
        RaiseEvent ControlEvent(sender, e)
    End Sub


    ''' <summary>
    ''' The custom object is a tag "UPC;&lt;last flag&gt;;&lt;control name&gt;" built in
    ''' UpdatePageCountsByControl. Each table is stored under its control name; when the flag is
    ''' "1", the collected counts are applied and the dictionary is cleared. Untagged results are
    ''' ignored.
    ''' </summary>
    Private Sub m_AsyncPageControlCount_AsyncDataAvailable(AsyncGetTableProvider As AsyncGetTableProvider, AsyncGetTableConsumer As AsyncGetTableConsumer, customObject As Object, table As Table) Handles m_AsyncPageControlCount.AsyncDataAvailable
        If m_UPC_Tables Is Nothing Then Exit Sub

        If TypeOf customObject Is String Then
            Dim c() As String = Split(CStr(customObject), ";")
            If c(0) = "UPC" Then
                m_UPC_Tables(c(2)) = table
                If c(1) = "1" Then
                    UpdatePageCountsByTable()
                    m_UPC_Tables.Clear()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Skipped while invisible. For each collected table, the control is looked up by name and the
    ''' count is read from the first cell. The count is formatted by GetCommentForControl and
    ''' written into the page caption. The HashSet makes each container re-caption and redraw once;
    ''' a failing entry is skipped without stopping the others.
    ''' </summary>
    Private Sub UpdatePageCountsByTable()
        If Not Visible Then Exit Sub
        Try
            Dim ContainersToProcess As New HashSet(Of Container)()
            For Each t In m_UPC_Tables
                Try
                    Dim control = Me(t.Key)
                    If control Is Nothing Then Continue For

                    Dim newCount As Integer = t.Value.GetValueAsInt32(0, 0)
                    Dim strCount As String = GetCommentForControl(control, newCount)
                    Dim page = control.Page
                    UpdatePageCaption(page, control, strCount)
                    ContainersToProcess.Add(page.Container)
                Catch
                End Try
            Next
            For Each Item In ContainersToProcess
                Item.SetCaption()
                Item.Redraw()
            Next


        Catch
        End Try


    End Sub


    ''' <summary>
    ''' Reacts to a property change. It finds the single-control page whose control is bound to bp,
    ''' comparing names case-insensitively, and rewrites its caption marker. The loop stops after
    ''' the first match.
    ''' </summary>
    Public Sub UpdatePageCountsByProperty(ByVal bp As OblaTec.BW2Browser.BusinessObjects.BusinessProperty)
        Try

            ' When this registry Boolean is off, the marker stays empty, so the caption is cleared
            ' rather than marked.
            Dim DisplayValueBoolean As Boolean = BusinessItem.Portal.RegistryEntryBoolean("2042b574-26b8-4635-bb38-c36f8415c4be")

            For Each kvp As KeyValuePair(Of Page, Integer) In PageControlCount
                Dim page As Page = kvp.Key
                If Not page.Container Is Nothing AndAlso Not page.Container.m_HideExpander AndAlso kvp.Value = 1 Then


                    Try
                        Dim control As Control = PageControls(page)
                        If TypeOf control Is IPropertyControl Then
                            If String.Equals(bp.Name, DirectCast(control, IPropertyControl).PropertyName, StringComparison.InvariantCultureIgnoreCase) Then
                                Dim strCount As String = ""
                                If DisplayValueBoolean Then
                                    With BusinessItem.Properties.Item(DirectCast(control, IPropertyControl).PropertyName)
                                        ' A Boolean property counts only when True. Example: a
                                        ' False checkbox value yields "", while True or any
                                        ' non-empty text yields "*".
                                        If Not .IsEmpty Then If (.DataType <> BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean) OrElse (.ValueAsBoolean) Then strCount = "*"
                                    End With
                                End If
                                UpdatePageCaption(page, control, strCount)
                                page.Container.SetCaption()
                                page.Container.Redraw()
                                Exit For
                            End If
                        End If
                    Catch
                    End Try
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only pages holding exactly one control get a count in their caption, so every other page is
    ''' filtered out before the update.
    ''' </summary>
    Public Sub UpdatePageCountIfPageContainsOneControl(ByVal con As Control, ByVal e As ControlEventArg)
        If con.Page Is Nothing Then Exit Sub
        If Not PageControlCount.ContainsKey(con.Page) Then Exit Sub
        If PageControlCount.Item(con.Page) <> 1 Then Exit Sub
        UpdatePageCountsByControl(con, e)
    End Sub

    ''' <summary>
    ''' Updates the title of the collapsing expanders according to the values of e.g. TreeGrids (count of rows), ImageControls (count of images)
    ''' </summary>
    ''' <param name="senderControl">Control which needs to be updated; null means: all controls</param>
    ''' <param name="e"></param>
    ''' <remarks>Passing in null as a Control applies the function to all controls</remarks>
    Public Sub UpdatePageCountsByControl(ByVal senderControl As Control, ByVal e As ControlEventArg)
        Try
            ' With this registry Boolean off, every matched caption is reset to empty and no query
            ' is queued.
            Dim DisplayValueBoolean As Boolean = m_controlDataProvider.Portal.RegistryEntryBoolean("2042b574-26b8-4635-bb38-c36f8415c4be")
            Dim SQLStatements As New ArrayList
            Dim SQLControls As New ArrayList
            Dim ContainersToProcess As New HashSet(Of Container)()
            '================================================================================================
            '======== Pages
            For Each kvp As KeyValuePair(Of Page, Integer) In PageControlCount
                Dim page As Page = kvp.Key
                If Not page.Container Is Nothing AndAlso Not page.Container.m_HideExpander AndAlso kvp.Value = 1 Then

                    Try
                        Dim control As Control = PageControls(page)
                        ' Nothing means a full pass over every single-control page. Otherwise only
                        ' the sender's page is handled, and the loop ends once it is reached.
                        If senderControl Is Nothing OrElse control Is senderControl Then
                            Dim strCount As String = ""
                            If DisplayValueBoolean Then
                                strCount = GetControlComment(control, e)
                                ' Database counts are queued only in a full pass and only when no
                                ' local count is known. An update for a single control never
                                ' issues queries.
                                If strCount = "" AndAlso senderControl Is Nothing Then
                                    Dim strSQL As String = GetControlSQLForCount(control)
                                    If strSQL <> "" Then
                                        SQLStatements.Add(strSQL)
                                        SQLControls.Add(control)
                                    End If
                                End If
                            End If
                            UpdatePageCaption(page, control, strCount)

                            ContainersToProcess.Add(page.Container)

                            If control Is senderControl Then Exit For
                        End If
                    Catch
                    End Try
                End If
            Next

            '================================================================================================
            '===== Async Works
            If SQLStatements.Count > 0 Then
                ' One tag per statement, with the flag set only on the last. Example: three
                ' controls A, B and C produce "UPC;0;A", "UPC;0;B" and "UPC;1;C".
                Dim customObject(SQLStatements.Count - 1) As Object
                For n As Integer = 0 To customObject.GetUpperBound(0)
                    customObject(n) = "UPC;" & CStr(IIf(n = customObject.GetUpperBound(0), "1", "0")) & ";" & DirectCast(SQLControls.Item(n), Control).Name
                Next
                ' All counts go out in one GetTables call with parallel statement and tag arrays.
                ' The results return through m_AsyncPageControlCount_AsyncDataAvailable.
                m_controlDataProvider.Portal.AsyncGetTableProvider.GetTables(m_AsyncPageControlCount, DirectCast(SQLStatements.ToArray(GetType(String)), String()), customObject, Nothing)
            End If

            ' Each affected container is re-captioned and redrawn once, however many of its pages
            ' changed.
            For Each Item In ContainersToProcess
                Item.SetCaption()
                Item.Redraw()
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Gets the comment for a specific control; note: the asynchronous (via business rules) values are not returned
    ''' </summary>
    ''' <param name="control"></param>
    ''' <param name="e"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetControlComment(ByVal control As Control, ByVal e As ControlEventArg) As String
        ' A property control yields "*" when its value is non-empty and not a False Boolean. An
        ' image control yields its count when above 0. A tree grid yields its base row count, with
        ' "+" appended when it can still load more; for example, 50 loaded rows of a partial
        ' result give "50+". An empty result makes the caller fall back to a SQL count.
        If TypeOf control Is IPropertyControl Then
            Dim p As String = DirectCast(control, IPropertyControl).PropertyName
            If BusinessItem.Properties.Exists(p) Then
                With BusinessItem.Properties.Item(p)
                    If Not .IsEmpty Then If (.DataType <> BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean) OrElse (.ValueAsBoolean) Then Return "*"
                End With
            End If

        ElseIf TypeOf control Is ImageControl Then
            With DirectCast(control, ImageControl)
                If .Count > 0 Then Return .Count.ToString
            End With

        ElseIf TypeOf control Is TreeGrid Then
            With DirectCast(control, TreeGrid)
                Dim table As Table = .InnerTable
                ' During a refresh, the event's table is used instead of the grid's inner table,
                ' so the count reflects the data being loaded.
                If TypeOf e Is TreeGrid.RefreshingData Then
                    table = DirectCast(e, TreeGrid.RefreshingData).Table
                End If
                If table IsNot Nothing AndAlso table.Columns.Count > 0 AndAlso table.BaseRowCount > 0 Then
                    Dim countAsString As String = table.BaseRowCount.ToString
                    If .IsAbleToReceiveMoreData Then countAsString &= "+"
                    Return countAsString
                End If
            End With

        End If
        Return ""
    End Function

    ''' <summary>
    ''' Builds a row-count query for image controls and tree grids; other controls get "". A tree
    ''' grid's saved filter from UserSettings is merged into its current statement first. The select
    ''' list is then replaced by COUNT(*) from the FROM position, and any trailing ORDER BY is cut.
    ''' Without a FROM match, the statement is returned unchanged.
    ''' </summary>
    Private Function GetControlSQLForCount(ByVal control As Control) As String
        Dim strSQL As String = ""
        If TypeOf control Is ImageControl Then
            Dim img As ImageControl = DirectCast(control, ImageControl)
            strSQL = img.GetStatement("")

        ElseIf TypeOf control Is TreeGrid Then
            Dim treeGrid As TreeGrid = DirectCast(control, TreeGrid)
            strSQL = treeGrid.GetCurrentSQLStatement()
            If strSQL <> "" Then
                Dim customFilter = UserSettings.GetString(DirectCast(control, TreeGrid).GUID & "SelectedFilterSQL")
                If customFilter <> "" Then
                    ' ORDER BY is removed before appending, so the filter joins the WHERE clause
                    ' instead of following the ordering. Example: "SELECT a FROM t WHERE x=1 ORDER
                    ' BY a" with filter "y=2" becomes "SELECT a FROM t WHERE x=1 AND y=2", and
                    ' then "SELECT COUNT(*) FROM t WHERE x=1 AND y=2".
                    Dim intOrder = TableUtilities.IndexOfWordNotInBrackets(strSQL, "order by")
                    If intOrder >= 0 Then strSQL = strSQL.Substring(0, intOrder)
                    If TableUtilities.IndexOfWordNotInBrackets(strSQL, "where") < 0 Then
                        strSQL &= " WHERE "
                    Else
                        strSQL &= " AND "
                    End If
                    strSQL &= customFilter
                End If
            End If
        End If

        If strSQL <> "" Then
            Dim intFrom As Integer = TableUtilities.GetFromIndex(strSQL)
            If intFrom >= 0 Then
                ' Counting from the FROM position keeps joins and filters while dropping the
                ' selected columns.
                strSQL = "SELECT COUNT(*) " & strSQL.Substring(intFrom)
                Dim intOrderBy = TableUtilities.IndexOfWordNotInBrackets(strSQL, "order by")
                If intOrderBy >= 0 Then strSQL = strSQL.Substring(0, intOrderBy)
            End If
        End If
        Return strSQL
    End Function

#End Region

End Class
End Namespace
