' Gives a visual control the behaviour it shares with all controls: debug tree dumps, XML layout
' export, page and protection lookup, visibility checks, painting, focus handling and
' drag-and-drop. Painting runs in two stages: Refresh renders the control into its Drawing buffer
' (m_Draw), and Paint(g) blits that buffer through a clip region, then paints the children and the
' edit-mode handles. Hidden decides whether a refresh is skipped and flagged in m_RefreshNeed
' instead. Focus goes through the shared FormHost.FocusControl; the DoSetFocus and DoLeaveFocus
' methods raise the control's own hooks and events. The whole file is compiled only when Config is
' not "Internet".
#If Not Config = "Internet" Then
Imports System.IO
Imports System.Text
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Modules.ControlData
Imports OblaTec.BW2Browser.Tools.DebugHandler
Imports System.Drawing.Imaging

Namespace Forms
	Partial Public Class Control
		Implements BW2Browser.Controls.Design.IEditable, IComparable, IDisposable, IntelliSensePropertyProvider

' The fields and events of this region are declared in Control.vb, with their initial values;
' this repeat of them is left out of the build.
#If CONTROL_ATTRIBUTE_FIELDS Then
#Region "Variables"

		Private m_IgnoreRefresh As Boolean
		Private m_DrawClipRect As Rectangle
		Private m_Draw As Drawing
		Private m_InhibitRefreshPaint As Boolean
		Private m_PageNo As Integer
		Private m_RefreshNeed As Boolean
		Private m_Disposed As Boolean
		Private m_RefreshNeeded As Boolean
		Friend m_Z As Integer
		Private m_Protection As RoleProtector.ProtectionLevel
		Friend m_Name As String
		Private m_Visible As Boolean
		Private m_Enabled As Boolean
		Private m_AvailablePlattform As Boolean
		Private m_AvailableWeb As Boolean
		Private m_Position As Point
		Private m_Size As Size
		Private m_SizeableHorizontal As Boolean
		Private m_SizeableVertical As Boolean
		Friend m_Protector As Protector

		' room for improvement.....
		Friend Shared m_SmallControlDistance As Integer

		Private m_Parent As Control
		Private m_Children() As Control
		Private m_ChildCount As Integer

		Private WithEvents m_Container As ControlContainer
		Private m_modified As Boolean
		Private m_hiddenWithRearrange As Boolean
		Private m_ContainsSQL As Boolean
		Protected m_KillingFocus As Boolean
		Private m_hasFocus As Boolean
		Friend m_ControlInitState As ControlInitState

		Public Event GotFocus As GotFocusEventHandler
		Public Event LostFocus As LostFocusEventHandler
		Public Event OnRefreshControl As OnRefreshControlEventHandler

#End Region
#End If

#Region "Debug"

		''' <summary>
		''' Writes one line per object and recurses into pages, containers and controls to build an
		''' indented tree. The branches are tested in order and the first match wins, so the
		''' specific types must stay above the general Control branch. The child prefix is built
		''' from the indent, with "+" turned into "¦" and "-" and "&gt;" into spaces. For example, "
		''' +--&gt; " becomes " ¦    ", so a grandchild is printed under " ¦     +--&gt; " and the
		''' vertical bar continues.
		''' </summary>
		Public Shared Sub ToDebugString(obj As Object, indentStr As String, sb As Text.StringBuilder)
			Dim lines As String = Replace(Replace(Replace(indentStr, "+", "¦"), "-", " "), ">", " ")

			If obj Is Nothing Then
				sb.Append(indentStr).Append("NULL").Append(vbNewLine)
			ElseIf TypeOf obj Is Page Then
				Dim p As Page = CType(obj, Page)

				sb.Append(indentStr).Append("[").Append(p.PageIndex).Append("]=").Append(p.Key).Append(vbNewLine)

				For c = 0 To p.ControlCount - 1
					ToDebugString(p.Control(c), lines + " +--> ", sb)
				Next
			ElseIf TypeOf obj Is FormHost Then
				Dim f As FormHost = CType(obj, FormHost)

				sb.Append(indentStr).Append(f.GetType.Name).Append(": ").Append(f.Name).Append(vbNewLine)

				For i = 0 To f.Containers.Count - 1
					ToDebugString(f.Containers.Item(i), lines + " +- ", sb)
				Next

			ElseIf TypeOf obj Is Container Then
				Dim b As Container = CType(obj, Container)
				sb.Append(indentStr).Append(b.GetType.Name).Append(": ").Append(b.Name)

				If b.PatternGUID <> "" Then
					sb.Append(", PatternGuid=")
					sb.Append(b.PatternGUID)
					sb.Append(", PatternName=")
					sb.Append(b.Pattern.Name)
				End If

				If b.Parent IsNot Nothing Then
					sb.Append(", Parent=")
					sb.Append(b.Parent.Name)
				End If

				If b.FirstChild IsNot Nothing Then
					sb.Append(", FirstChild=")
					sb.Append(b.FirstChild.Name)
				End If

				If b.NextContainer IsNot Nothing Then
					sb.Append(", NextContainer=")
					sb.Append(b.NextContainer.Name)
				End If

				sb.Append(", PageCount=").Append(b.Pages.Count)
				sb.Append(vbNewLine)

				For i = 0 To b.Pages.Count - 1
					ToDebugString(b.Pages.Item(i), lines + " +- ", sb)
				Next

			ElseIf TypeOf obj Is ControlContainer Then
				Dim c As ControlContainer = CType(obj, ControlContainer)

				sb.Append(indentStr).Append(c.GetType.Name)

				If c.PatternGUID <> "" Then
					sb.Append(", PatternGuid=")
					sb.Append(c.PatternGUID)
					sb.Append(", PatternName=")
					sb.Append(c.Pattern.Name)
				End If

				sb.Append(vbNewLine)

				For i = 0 To c.ControlCount - 1
					ToDebugString(c.Control(i), lines + " +--> ", sb)
				Next

			ElseIf TypeOf obj Is IPropertyControl Then
				Dim c As Control = CType(obj, Control)

				sb.Append(indentStr).Append(c.GetType.Name).Append(": ").Append(c.Name)
				sb.Append(", PropertyName=").Append(CType(obj, IPropertyControl).PropertyName).Append(vbNewLine)

			ElseIf TypeOf obj Is Control Then
				Dim c As Control = CType(obj, Control)

				sb.Append(indentStr).Append(c.GetType.Name).Append(": ").Append(c.Name).Append(vbNewLine)

			Else

				sb.Append(indentStr).Append(obj.GetType.Name).Append(": ").Append(obj.ToString()).Append(vbNewLine)
			End If
		End Sub

#End Region

		''' <summary>
		''' Returns True if the host is executing a layout loop. In this case we do not have to synchronize
		''' any control entries with the application (i.e. observing PageIndex changes)
		''' </summary>
		Protected ReadOnly Property IsHostSettingLayout As Boolean
			Get
				' Short-circuits, so a control with no container or no host counts as not in a
				' layout loop.
				Return Container IsNot Nothing AndAlso Container.Host IsNot Nothing AndAlso Container.Host.IsSettingLayout
			End Get
		End Property

		Public Property ContainsSQL As Boolean
			Get
				Return m_ContainsSQL
			End Get
			Set
				m_ContainsSQL = Value
			End Set
		End Property

		Public Overridable Property Modified As Boolean
			Get
				Return m_modified
			End Get
			Set(value As Boolean)
				m_modified = value
			End Set
		End Property

		Public Overridable Sub DeActivateChain()
		End Sub

		' export design definition to a dynamic view (i.e. avoiding export from controls content to a xml "script" file
		' default implementation does not save the control, only general and container controls allow an separate export from code
		Protected Overridable Sub WriteControlAttributes(tw As Xml.XmlTextWriter, Context As ExportContext)
			' Optional attributes are written only when they differ from the defaults (non-empty
			' key, disabled, hidden), which keeps the exported XML small.
			If Name <> "" Then
				tw.WriteAttributeString("Key", Name)
			End If

			If Not Enabled Then
				tw.WriteAttributeString("Enabled", "0")
			End If

			If Not Visible Then
				tw.WriteAttributeString("Visible", "0")
			End If

			If TypeOf Me Is IPropertyControl Then
				Dim ip As IPropertyControl = CType(Me, IPropertyControl)

				If ip.ConfiguredPropertyName <> "" Then
					tw.WriteAttributeString("Property", ip.ConfiguredPropertyName)
				End If

			End If

			If TypeOf Me Is ICaptionControl Then
				Dim ic As ICaptionControl = CType(Me, ICaptionControl)

				If ic.CaptionKey <> "" Then
					tw.WriteAttributeString("CaptionKey", ic.CaptionKey)
				End If

				' CaptionWidth is written for every caption control, even when no caption key is
				' set.
				tw.WriteAttributeString("CaptionWidth", ic.CaptionWidth)
			End If

			If Me.LayoutHint <> "" Then
				tw.WriteAttributeString("LayoutHint", Me.LayoutHint)
			End If

			tw.WriteAttributeString("Y", Me.Position.Y)
			' Height defaults to the pixel height and Width to nothing. Anchoring and a layout
			' hint can replace either with a percentage.
			Dim strH As String = ""
			Dim strW As String
			strH = Me.Size.Height
			strW = ""
			' Anchored Size
			If Me.Anchor.Active Then
				If Me.Anchor.Bottom Then
					strH = "100%"
				End If

				' A fixed pixel width is exported only when both anchor sides are absolute and
				' differ.
				If Not Me.Anchor.RightRelative AndAlso Not Me.Anchor.LeftRelative AndAlso Me.Anchor.Left <> Me.Anchor.Right Then
					strW = Me.Size.Width
				ElseIf Me.LayoutHint <> "" Then
					strW = "100%"
				End If
			End If

			' A layout hint always wins for the width. For example, a bottom-anchored control with
			' a hint exports Height "200" and Width "100%" instead of "100%" for both, whatever
			' width the anchor step chose.
			If Me.LayoutHint <> "" Then
				strW = "100%"
				If strH = "100%" Then strH = "200"
			End If
			tw.WriteAttributeString("Height", strH)
			If strW <> "" Then
				tw.WriteAttributeString("Width", strW)
			End If

			' The protector adds its own attributes before the ControlGuid, which is always
			' written last.
			If m_Protector IsNot Nothing Then
				m_Protector.ExportLayout(tw, Context)
			End If

			tw.WriteAttributeString("ControlGuid", Me.GUID)
		End Sub

		Protected Overridable Sub OnExportLayout(tw As Xml.XmlTextWriter, Context As ExportContext)
			' With no context nothing is written, not even an empty element.
			If Context IsNot Nothing Then
				tw.WriteStartElement(Me.GetType.Name)

				WriteControlAttributes(tw, Context)

				tw.WriteEndElement()
			End If
		End Sub

		''' <summary>
		''' export only design definition to a dynamic view (i.e. avoiding export from controls content to a xml "script" file)
		''' </summary>
		''' <param name="tw">xml text writer</param>
		''' <param name="Context">export context</param>
		Public Overridable Sub ExportLayout(tw As Xml.XmlTextWriter, Context As ExportContext)

			If Context Is Nothing Then
				Return
			End If

			' A FormHost is sent to its own ExportLayout, so it never gets the per-control element
			' that OnExportLayout writes.
			If TypeOf Me Is FormHost Then
				CType(Me, FormHost).ExportLayout(tw, Context)
				Return
			End If

			OnExportLayout(tw, Context)
		End Sub

		Public ReadOnly Property BrowseContext As BusinessObjects.BrowseContext
			Get
				' Walks up the business item chain and returns the first browse context it finds.
				' The walk stops with Nothing at an item that has no host or whose host is an
				' ExtendedFormHost.
				Dim Item As BusinessItem
				Item = Container.BusinessItem

				While Item IsNot Nothing
					If Item.BrowseContext IsNot Nothing Then
						Return Item.BrowseContext
					End If

					If Item.Host Is Nothing OrElse TypeOf Item.Host Is ExtendedFormHost Then
						' ExtendedFormHost means a modal view,
						' so we do different context administration for this view
						Exit While
					End If

					Item = Item.Parent
				End While

				Return Nothing
			End Get
		End Property

		''' <summary>
		''' returns the control page
		''' page may be allocated in container or if there are no pages of the container in the controlcontainer
		''' </summary>
		''' <returns>page</returns>

		Public ReadOnly Property Page As Page
			Get
				' Controls on a paged Container take their page from m_PageNo. A value of -1 means
				' no page and yields Nothing. Any failure, such as an out-of-range index or a
				' missing container, is turned into an ArgumentException.
				Try
					If TypeOf m_Container Is Container Then

						If m_PageNo = -1 Then
							Return Nothing
						End If

						Return CType(m_Container, Container).Pages(m_PageNo)
					End If

					Return m_Container.Page

				Catch
					Throw New ArgumentException("no page available")
				End Try
			End Get
		End Property

		''' <summary>
		''' may restrict the availability of the control in web server based portal apps
		''' </summary>
		''' <returns></returns>
		Public ReadOnly Property AvailableInWeb As Boolean
			Get
				Return m_AvailableWeb
			End Get
		End Property

		''' <summary>
		''' may restrict the availability of the control in portal apps
		''' </summary>
		''' <returns></returns>
		Public ReadOnly Property AvailableInPlattform As Boolean
			Get
				Return m_AvailablePlattform
			End Get
		End Property

		Public Sub MakeShowing()
			' Brings the container to this control's page and expands it before moving focus here.
			' MakeVisible below does the same without taking focus.
			If TypeOf m_Container Is Container Then
				CType(m_Container, Container).SetActivePage(m_PageNo)
				CType(m_Container, Container).Expanded = True
			End If

			SetFocus()
		End Sub

		Public Sub MakeVisible()
			If TypeOf m_Container Is Container Then
				CType(m_Container, Container).SetActivePage(m_PageNo)
				CType(m_Container, Container).Expanded = True
			End If
		End Sub
		'''''''''''''''''''''''''
		'# hide the control and move all controls below the same size higher
		Public Sub HideWithRearrangeControlsBelow()
			' Controls are moved only when the visibility really changes. m_hiddenWithRearrange
			' records the move so that only ShowWithRearrangeControlsBelow undoes it.
			If Not Visible Then Exit Sub

			Visible = False
			m_hiddenWithRearrange = True

			Dim pos As Point = Position
			Dim ctrlSize As Size = Size

			' Only controls of the same page that lie strictly below this one and fit inside its
			' horizontal span move up. For example, hiding a control at Y=100 with height 20, when
			' m_SmallControlDistance is 4, moves a control from Y=150 to Y=126.
			With Page
				For i = 0 To .ControlCount - 1
					Dim ctrl As Control = .Control(i)
					If ctrl Is Me Then Continue For
					If ctrl.Position.Y <= pos.Y Then Continue For
					If ctrl.Position.X < pos.X Then Continue For
					If ctrl.Position.X + ctrl.Size.Width > pos.X + ctrlSize.Width Then Continue For

					ctrl.Position = New Point(ctrl.Position.X, ctrl.Position.Y - (ctrlSize.Height + m_SmallControlDistance))
				Next
			End With

			Container.Refresh()
			Container.Redraw()
		End Sub
		'''''''''''''''''''''''''
		'# show the control and move all controls below the same size down
		Public Sub ShowWithRearrangeControlsBelow()
			If Visible Then Exit Sub

			' If the control was hidden by a plain Visible=False, nothing below it was moved, so
			' it is only made visible again.
			If Not m_hiddenWithRearrange Then
				Visible = True
				Exit Sub
			End If

			Visible = True
			Dim pos As Point = Position
			Dim ctrlSize As Size = Size

			With Page
				For i = 0 To .ControlCount - 1
					Dim ctrl As Control = .Control(i)
					If ctrl Is Me Then Continue For
					' Here the test is strict less-than, so controls at the same Y as this one
					' move too. The hide pass skips them because it uses less-or-equal.
					If ctrl.Position.Y < pos.Y Then Continue For
					If ctrl.Position.X < pos.X Then Continue For
					If ctrl.Position.X + ctrl.Size.Width > pos.X + ctrlSize.Width Then Continue For

					ctrl.Position = New Point(ctrl.Position.X, ctrl.Position.Y + (ctrlSize.Height + m_SmallControlDistance))
				Next
			End With

			Container.Refresh()
			Container.Redraw()
			' The flag is cleared only after the move, so a repeated show call cannot shift the
			' controls twice.
			m_hiddenWithRearrange = False
		End Sub
		Public Sub SetVisibleWithRearrange(ByVal vis As Boolean)
			If vis Then
				ShowWithRearrangeControlsBelow()
			Else
				HideWithRearrangeControlsBelow()
			End If
		End Sub

		Protected Sub SetDrawBackColor(c As Color)
			' Changes the existing Drawing in place, or creates it on first use; BackColor is then
			' set in either case.
			If m_Draw IsNot Nothing Then
				m_Draw.BaseColor = c
			Else
				m_Draw = New Drawing(c)
			End If

			m_Draw.BackColor = c
		End Sub

		Protected Overridable Sub OnNameChange(NewName As String)
			Dim m As Tools.Menus

			m = GetMenus()

			' The rename goes ahead only when a menu exists under the old name and none under the
			' new one. Otherwise m_Name is left as it was, so a name clash silently keeps the old
			' name.
			If m IsNot Nothing AndAlso m.KeyExists(Name) AndAlso Not m.KeyExists(NewName) Then
				m(Name).Rename(NewName)

				Try
					' Errors while clearing the renamed menu are ignored, so the rename still
					' takes effect.
					m(NewName).Clear()

				Catch
				End Try

				m_Name = NewName
			End If
		End Sub

		Protected Function CreateMenu(Key As String) As Tools.MenuItem
			Dim m As Tools.Menus

			m = GetMenus()

			' Returns the existing menu item for the key, or adds one and returns it; a key is
			' never added twice.
			If m.KeyExists(Key) Then
				Dim item As Tools.MenuItem = m(Key)
				Return item
			Else
				m.Add(Key)
			End If

			Return m(Key)
		End Function

		Friend Function CompareTo(obj As Object) As Integer
			' Sorts by descending m_Z. If this control has m_Z=2 and the other has 5, the result
			' is 1, so this control comes after the other.
			If CType(obj, Control).m_Z > m_Z Then
				Return 1
			ElseIf CType(obj, Control).m_Z < m_Z Then
				Return -1
			Else
				Return 0
			End If
		End Function

		Private Function IComparable_CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
			Return CompareTo(obj)
		End Function

		Public ReadOnly Property Protection As RoleProtector.ProtectionLevel
			Get
				Return m_Protection
			End Get
		End Property

		Friend Sub CheckProtection()
			' With no container the control is fully protected and CheckReadOnly is not called.
			If m_Container Is Nothing Then
				m_Protection = RoleProtector.ProtectionLevel.FullProtection
			Else

				' In edit mode the control is always ReadWrite. The level computed below is still
				' derived, but it is not stored.
				If m_Container.InEditmode Then
					m_Protection = RoleProtector.ProtectionLevel.ReadWrite
				End If

				' Starts at ReadWrite and narrows with Math.Min over each source: the page (for
				' top-level controls only), the container and the control's own roles. The
				' smallest numeric level wins.
				Dim pl As RoleProtector.ProtectionLevel = RoleProtector.ProtectionLevel.ReadWrite

				If TypeOf m_Container Is Container Then
					Dim c As Container = CType(m_Container, Container)

					If m_Parent Is Nothing Then
						' A top-level control with no valid page is treated as fully protected.
						If m_PageNo < 0 OrElse c.m_Pages(m_PageNo) Is Nothing Then
							pl = RoleProtector.ProtectionLevel.FullProtection
						Else
							pl = CType(Math.Min(c.m_Pages(m_PageNo).Protector.ProtectionLevel, pl), RoleProtector.ProtectionLevel)
						End If
					End If

					pl = CType(Math.Min(c.m_Protector.ProtectionLevel, pl), RoleProtector.ProtectionLevel)
				End If

				pl = CType(Math.Min(m_Protector.m_Roles.Protection(Me.m_Container.BusinessItem, Nothing), pl), RoleProtector.ProtectionLevel)
				If Not m_Container.InEditmode Then
					m_Protection = pl
				End If
				CheckReadOnly()
			End If
		End Sub

		Public Sub CheckReadOnly()
			OnCheckReadOnly()
		End Sub

		Protected Overridable Sub OnCheckReadOnly()
			InvalidateDisplay()
		End Sub

		Public Sub RefreshChildren()
			If m_IgnoreRefresh Then
				Exit Sub
			End If

			' Refreshes depth-first, each child before its own children. m_IgnoreRefresh
			' suppresses only this control's walk, not the children's own flags.
			For i = 0 To m_ChildCount - 1
				m_Children(i).Refresh()
				m_Children(i).RefreshChildren()
			Next

		End Sub

		Public Sub UpdateDisplay()
			If Container IsNot Nothing AndAlso Container.Box IsNot Nothing Then
				Container.Box.Update()
			End If
		End Sub

		Public Sub Refresh()
			If m_IgnoreRefresh Then
				Exit Sub
			End If

			' A hidden control is not drawn. m_RefreshNeed records that a redraw is still owed.
			If Hidden() Then
				m_RefreshNeed = True
				Exit Sub
			End If

			If m_Container.Box IsNot Nothing AndAlso Not Container.ControlDataProvider.IsClosed Then
				' Drawing must happen on the thread that owns the box, so the call re-enters
				' itself through Invoke and returns.
				If m_Container.Box.InvokeRequired Then
					m_Container.Box.Invoke(
					 Sub()
						 Refresh()
					 End Sub)
					Exit Sub
				End If

				Try
					Dim g As Graphics = m_Container.CreateGraphics()

					If g IsNot Nothing Then
						Try
							' Renders into the Drawing session sized to the control. Errors from
							' OnRefresh are traced, and errors from event handlers are swallowed,
							' so EndSession always runs.
							m_Draw.StartSession(g, DrawingRectangle.Location, m_Size)
							Try
								OnRefresh(m_Draw)
							Catch ex As Exception
								TraceError(ex)
							End Try

							Try
								RaiseEvent OnRefreshControl(Me, m_Draw, 0)
							Catch ex As Exception
							End Try

							m_Draw.EndSession()

							' The box is invalidated without its child controls, which lets the
							' buffered bitmap reach the screen on the next paint.
							' m_InhibitRefreshPaint suppresses this.
							If Not m_InhibitRefreshPaint AndAlso m_Draw.UseMemBitmap Then
								m_Container.Box.Invalidate(New Rectangle(DrawingRectangle.X, DrawingRectangle.Y, m_Size.Width, m_Size.Height), False)
							End If
						Finally
							g.Dispose()
						End Try
					End If
				Finally
					' Cleared even when no graphics could be created or drawing failed.
					m_RefreshNeeded = False
				End Try

			End If
		End Sub

		''' <summary>
		''' Both rectangle overloads only invalidate the area; the graphics argument is not used.
		''' </summary>
		Friend Sub Refresh(Rect As Rectangle, g As Graphics)
			If m_IgnoreRefresh Then
				Exit Sub
			End If

			InvalidateDisplay(Rect)
		End Sub

		Friend Sub Refresh(Rect As Rectangle)
			If m_IgnoreRefresh Then
				Exit Sub
			End If

			InvalidateDisplay(Rect)
		End Sub

		Protected Sub Paint()
			If m_IgnoreRefresh Then
				Exit Sub
			End If

			If Hidden() Then
				Exit Sub
			End If

			' Creates graphics for the container, paints, and always disposes them.
			Dim g As Graphics = m_Container.CreateGraphics()

			If g IsNot Nothing Then
				Try
					Paint(g)
				Finally
					g.Dispose()
				End Try

			End If
		End Sub

		Public Property IgnoreRefresh As Boolean
			Get
				Return m_IgnoreRefresh
			End Get
			Set
				m_IgnoreRefresh = Value
			End Set
		End Property

		Protected Overridable Sub OnShowContextHelp()
		End Sub

		Public Function IsHidden() As Boolean
			' Unlike Hidden, this one also treats a control as hidden when its rectangle is
			' scrolled or clipped fully out of view on screen. An invisible top-level control
			' still counts as shown in edit mode.
			If Not m_Visible AndAlso (Not Me.Container.InEditmode OrElse Parent IsNot Nothing) Then
				Return True
			End If

			If m_Disposed Then
				Return True
			End If

			If m_Parent IsNot Nothing AndAlso m_Parent.IsHidden Then
				Return True
			End If

			If TypeOf m_Container Is Container Then
				If CType(m_Container, Container).m_ChangingPage Then
					Return True
				End If

				If Not CType(m_Container, Container).Expanded Then
					Return True
				End If

				If m_Parent Is Nothing Then
					If m_PageNo <> CType(m_Container, Container).ActivePage Then
						Return True
					End If
				End If
			End If

			If m_Container IsNot Nothing Then
				Dim r As Rectangle
				r = Me.Rect

				Dim actCtrl As System.Windows.Forms.Control

				actCtrl = m_Container.Box

				' Converts the control's rectangle to screen coordinates and intersects it with
				' each ancestor window's display area up the WinForms parent chain. An empty
				' result means nothing of it can be seen.
				r = actCtrl.RectangleToScreen(r)

				While Not actCtrl.Parent Is Nothing AndAlso Not r.IsEmpty
					Dim rr As Rectangle

					rr = actCtrl.Parent.RectangleToScreen(actCtrl.Parent.DisplayRectangle)

					r.Intersect(rr)
					actCtrl = actCtrl.Parent
				End While

				r.Intersect(actCtrl.RectangleToScreen(actCtrl.DisplayRectangle))

				If r.IsEmpty Then
					Return True
				End If
			End If

			Return False
		End Function

		''' <summary>
		''' Recurses up the container parents. When nothing matches, the function ends without a
		''' Return and so yields the Boolean default, False.
		''' </summary>
		Private Function ContainerHidden(Container As Container) As Boolean
			If Not Container.Expanded Then
				Return True
			ElseIf Not Container.Visible Then
				Return True
			ElseIf Container.Parent IsNot Nothing AndAlso ContainerHidden(Container.Parent) Then
				Return True
			End If
		End Function

		''' <summary>
		''' Checked before every refresh and paint. Besides visibility, it hides the control while
		''' the host sets layout, while the page changes, when the container is collapsed, and
		''' outside edit mode when the container or page is protected.
		''' </summary>
		Protected Function Hidden() As Boolean
			If Not m_AvailablePlattform Then
				Return True
			End If

			If m_Disposed Then
				Return True
			End If

			' An invisible child is always hidden. An invisible top-level control is still drawn
			' in edit mode, so the designer can select it.
			If Not m_Visible AndAlso ((Container IsNot Nothing AndAlso Not Me.Container.InEditmode) OrElse Parent IsNot Nothing) Then
				Return True
			End If

			If m_Parent IsNot Nothing AndAlso m_Parent.Hidden Then
				Return True
			End If

			If m_Container IsNot Nothing AndAlso m_Container.Host IsNot Nothing AndAlso m_Container.Host.SettingLayout Then
				Return True
			End If

			If TypeOf m_Container Is Container Then
				If CType(m_Container, Container).m_ChangingPage Then
					Return True
				End If

				If Not CType(m_Container, Container).Expanded Then
					Return True
				End If

				If Not Container.InEditmode Then
					If CType(m_Container, Container).m_Protector.IsProtected Then
						Return True
					End If

					If Page IsNot Nothing AndAlso Page.Protector.IsProtected Then
						Return True
					End If
				End If

				If m_Parent Is Nothing Then
					If m_PageNo <> CType(m_Container, Container).ActivePage Then
						Return True
					End If
				End If

				If CType(m_Container, Container).Parent IsNot Nothing Then
					If ContainerHidden(CType(m_Container, Container).Parent) Then
						Return True
					End If
				End If
			End If

			If m_Disposed Then
				Return True
			End If

			Return False
		End Function


		Friend Sub Paint(g As Graphics)
			If Hidden() OrElse g Is Nothing Then
				Exit Sub
			End If

			Dim r As Region, i As Integer

			' The clip starts from the control's rectangle, narrowed to the parent's rectangle and
			' to m_DrawClipRect, which is shifted by the control position.
			r = New Region(DrawingRectangle)

			If m_Parent IsNot Nothing Then
				r.Intersect(m_Parent.DrawingRectangle)
			End If

			If Not m_DrawClipRect.IsEmpty Then
				Dim cr As Rectangle = m_DrawClipRect

				cr.Offset(m_Position)
				r.Intersect(cr)
			End If

			For i = 0 To m_ChildCount - 1
				If m_Children(i).Visible Then
					' Only fully opaque children (alpha 255) are cut out of the clip, because they
					' overdraw this area anyway. Translucent children need the background beneath
					' them.
					If m_Children(i).BackColor.A = 255 Then
						r.Exclude(m_Children(i).DrawingRectangle)
					End If
				End If
			Next

			g.Clip = r

			m_Draw.Blit(g, DrawingRectangle.Location)

			For i = 0 To m_ChildCount - 1
				m_Children(i).Paint(g)
			Next

			' The clip is reset to the full control rectangle, so OnPaint may draw over children.
			g.SetClip(DrawingRectangle)

			Try
				OnPaint(g)
			Catch ex As Exception
				TraceError(ex)
			End Try

			If m_Container.Editmode Then
				Dim b As Brush
				Dim p As Pen
				Dim siz As Integer

				' Handles are drawn when this control is the selected one, or when it lies on the
				' selected page.
				If FormHost.SelectedControl IsNot Nothing AndAlso If(TypeOf FormHost.SelectedControl Is Page, CType(FormHost.SelectedControl, Page).Contains(Me), FormHost.SelectedControl Is Me) Then

					siz = m_Container.App.CurrentStyle.Metrics.MoverSize

					b = New SolidBrush(m_Container.App.CurrentStyle.Colors.GetColor("Mover"))
					p = New Pen(m_Container.App.CurrentStyle.Colors.GetColor("Mover"))

					' Eight handles: four corners, plus the middle of the left and right sides and
					' the middle of the top and bottom. Filled handles mark sizeable directions
					' and outlined ones fixed directions. For example, X=10, width 100 and siz 6
					' put a middle handle at x=57.
					If m_SizeableHorizontal AndAlso m_SizeableVertical AndAlso Not TypeOf FormHost.SelectedControl Is Page Then
						g.FillRectangle(b, m_Position.X, DrawingRectangle.Y, siz, siz)
						g.FillRectangle(b, m_Position.X + m_Size.Width - siz, DrawingRectangle.Y, siz, siz)
						g.FillRectangle(b, m_Position.X, DrawingRectangle.Y + m_Size.Height - siz, siz, siz)
						g.FillRectangle(b, m_Position.X + m_Size.Width - siz, DrawingRectangle.Y + m_Size.Height - siz, siz, siz)
					Else
						g.DrawRectangle(p, m_Position.X, DrawingRectangle.Y, siz - 1, siz - 1)
						g.DrawRectangle(p, m_Position.X + m_Size.Width - siz, DrawingRectangle.Y, siz - 1, siz - 1)
						g.DrawRectangle(p, m_Position.X, DrawingRectangle.Y + m_Size.Height - siz, siz - 1, siz - 1)
						g.DrawRectangle(p, m_Position.X + m_Size.Width - siz, DrawingRectangle.Y + m_Size.Height - siz, siz - 1, siz - 1)
					End If

					If m_SizeableHorizontal AndAlso Not TypeOf FormHost.SelectedControl Is Page Then
						g.FillRectangle(b, m_Position.X, CInt(DrawingRectangle.Y + m_Size.Height / 2 - siz / 2), siz, siz)
						g.FillRectangle(b, m_Position.X + m_Size.Width - siz, CInt(DrawingRectangle.Y + m_Size.Height / 2 - siz / 2), siz, siz)
					Else
						g.DrawRectangle(p, m_Position.X, CInt(DrawingRectangle.Y + m_Size.Height / 2 - siz / 2), siz - 1, siz - 1)
						g.DrawRectangle(p, m_Position.X + m_Size.Width - siz, CInt(DrawingRectangle.Y + m_Size.Height / 2 - siz / 2), siz - 1, siz - 1)
					End If

					If m_SizeableVertical AndAlso Not TypeOf FormHost.SelectedControl Is Page Then
						g.FillRectangle(b, CInt(m_Position.X + m_Size.Width / 2 - siz / 2), DrawingRectangle.Y, siz, siz)
						g.FillRectangle(b, CInt(m_Position.X + m_Size.Width / 2 - siz / 2), DrawingRectangle.Y + m_Size.Height - siz, siz, siz)
					Else
						g.DrawRectangle(p, CInt(m_Position.X + m_Size.Width / 2 - siz / 2), DrawingRectangle.Y, siz - 1, siz - 1)
						g.DrawRectangle(p, CInt(m_Position.X + m_Size.Width / 2 - siz / 2), DrawingRectangle.Y + m_Size.Height - siz, siz - 1, siz - 1)
					End If

					p.Dispose()
					p = Nothing
					b.Dispose()
					b = Nothing

				End If
			Else
				' Outside edit mode, a control whose protection level is numerically 0 gets the
				' lock image in its top-right 16 pixels.
				If Protection = 0 Then
					g.DrawImage(Controls.m_PicLocked, New Point(Me.Position.X + Me.Size.Width - 16, Me.Position.Y))
				End If
			End If

			g.ResetClip()

			r.Dispose()
		End Sub

		Public Function HasFocus() As Boolean
			Return FormHost.FocusControl Is Me
		End Function

		Public Sub SetFocus()
			' Before the control is created, focus cannot be set yet, so the host is told to focus
			' this name by default later.
			If m_ControlInitState < ControlInitState.Created AndAlso Container IsNot Nothing AndAlso Container.Host IsNot Nothing Then
				Container.Host.SetDefaultFocusControl(Name)
				Exit Sub
			End If

			FormHost.FocusControl = Me
			If FormHost.FocusControl IsNot Nothing Then
				FormHost.ActiveContainer = FormHost.FocusControl.Container
			End If

		End Sub

		Public Sub LeaveFocus()
			' check whether we contain/own the focused control
			Dim c As Control


			c = FormHost.FocusControl

			' Walks up from the focused control. The loop ends early only when it meets this
			' control or a direct child of it; otherwise c reaches Nothing and focus is left
			' alone.
			While c IsNot Nothing
				If c Is Me Then
					Exit While
				End If

				If c.ParentControl Is Me Then
					Exit While
				End If

				c = c.ParentControl
			End While


			If c Is Nothing Then
				Exit Sub
			End If

			c = FormHost.FocusControl

			If c.Container IsNot Nothing AndAlso c.Container.Host IsNot Nothing Then
				Try
					' The host's chain is deactivated before focus is cleared. If that throws,
					' focus is kept.
					c.Container.Host.DeActivateChain()

				Catch
					' fail silently if deactivating control chain fails (happens if navigating from host)
					Exit Sub
				End Try
			End If

			FormHost.FocusControl = Nothing
		End Sub

		' check the control and its children's control whether any of its children has focus
		Friend Shared Function HasChildFocus(c As System.Windows.Forms.Control) As Boolean
			Dim child As System.Windows.Forms.Control

			If c Is Nothing Then
				Return False
			End If

			' checking the children first - otherwise focus edges inside of the control
			' may cause an focus taking from a child to the parent control, if the focus is
			' navigated inside of a child control
			For Each child In c.Controls
				' Depth-first: each child is checked, then its descendants, before the next
				' sibling.
				If child.Focused Then
					Return True
				End If

				If HasChildFocus(child) Then
					Return True
				End If
			Next

			Return False
		End Function

		Public Sub KillFocus()
			Dim ki As Boolean

			' Saves and restores the previous flag, so nested KillFocus calls keep the outer
			' caller's state.
			ki = m_KillingFocus
			m_KillingFocus = True

			Try
				LeaveFocus()
			Finally
				m_KillingFocus = ki
			End Try
		End Sub

		Friend Sub DoSetFocus()
			' Controls inside a drop-down container take no part in focus events.
			If m_Container IsNot Nothing AndAlso TypeOf m_Container Is Tools.DropDownContainer Then
				Exit Sub
			End If

			If m_Enabled AndAlso m_Visible Then
				Try
					' Order: the override hook, then the container-level event, then GotFocus,
					' then SetFocusInner. Errors in the hook are only traced, so the events still
					' fire.
					OnGotFocus()

				Catch ex As Exception
					TraceError(ex)
				End Try

				m_Container.RaiseControlEvent(Me, New ControlEventArg("SetFocus", Nothing))

				RaiseEvent GotFocus(Me)
				SetFocusInner()
			End If
		End Sub

		Protected Overridable Sub OnGotFocus()
		End Sub

		Friend Sub DoLeaveFocus()
			If m_Container IsNot Nothing AndAlso TypeOf m_Container Is Tools.DropDownContainer Then
				Exit Sub
			End If

			m_hasFocus = False

			' A disposed control raises no lost-focus events, but its display is still invalidated
			' below.
			If Not m_Disposed Then
				Try
					OnLostFocus()
				Catch ex As Exception
					TraceError(ex)
				End Try

				m_Container.RaiseControlEvent(Me, New ControlEventArg("LeaveFocus", Nothing))

				RaiseEvent LostFocus(Me)
			End If

			' On LostFocus the ParentContainer refers the current PageNo for its visibility. So the visibility must be updated (default=false), otherwise the working area hides the control.
			' Apply only in this class, does not affect other control classes.
			InvalidateDisplay()
		End Sub

		Protected Overridable Sub OnLostFocus()
		End Sub

		Public Overridable Function QueryDragOver(e As System.Windows.Forms.DragEventArgs) As System.Windows.Forms.DragDropEffects
			Dim evt As New SystemQueryDragOver(Me, e)

			' Rejects data that carries the portal info format with the GUID of another portal
			' instance, so drags across instances are refused.
			If e.Data.GetDataPresent("CYRIVO.PortalInfo") AndAlso CStr(e.Data.GetData("CYRIVO.PortalInfo")) <> Portal.CurrentInstance.GUID Then
				Return DragDropEffects.None
			End If

			Container.RaiseControlEvent(Me, evt)

			' A drop is offered only when a container event handler marked the query handled, and
			' then only as Copy.
			If evt.Handled Then
				' only accept drop events, except in the case of linked controls
				Return DragDropEffects.Copy
			End If

			Return DragDropEffects.None
		End Function

		Public Overridable Sub DragLeave()
		End Sub

		Public Overridable Sub DragDrop(e As System.Windows.Forms.DragEventArgs)
			Dim evt As New SystemDragDrop(e)

			Container.RaiseControlEvent(Me, evt)
		End Sub

	End Class

End Namespace
#End If
