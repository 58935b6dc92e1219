' Gives controls their keyboard tab order, saves and restores their layout as a versioned binary
' record, and exposes the position, size, visibility and enabled state that drive repainting,
' anchor updates and events. SetTabInGroup numbers a group of controls in reading order, and
' FindNextTabControl and FindPreviousTabControl walk siblings by TabIndex, wrapping around and
' then handing over to the parent. GetLayoutStream writes fields in a fixed order under layout
' version 18, and SetLayoutStream reads them back in that order, checking the stored version
' before each field. m_Position is kept in container coordinates, while Position works relative to
' the parent control.
Imports System.Drawing
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices.Marshal
Imports OblaTec.BW2Browser.Forms.Design.AnchorStyleExtensions
Imports OblaTec.BW2Browser.Forms.Design.Controls
Imports System.ComponentModel
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls.Design

Namespace Forms
Partial Public Class Control
	Implements IEditable
	Implements IComparable, System.IDisposable
	Implements IntelliSensePropertyProvider


	''' <summary>
	''' Numbers every control in the group in reading order, starting at OffsetIndex + 1.
	''' OffsetIndex is ByRef, so the caller can continue the numbering across several groups. The
	''' fixed arrays hold at most 501 controls. An empty table leaves OffsetIndex unchanged.
	''' </summary>
	Private Shared Sub SetTabInGroup(ByVal HT As Hashtable, ByRef OffsetIndex As Integer)
		Dim co As Forms.Control
		Dim A(500) As Forms.Control
		Dim B(500) As Long
		Dim Counter As Integer
		Dim I As Integer
		Dim de As DictionaryEntry

		Dim et As IDictionaryEnumerator = HT.GetEnumerator()
		While et.MoveNext
			de = CType(et.Current, DictionaryEntry)
			co = CType(de.Value, Forms.Control)
			A(Counter) = co
			' The key sorts by row, then by column. With a box width of 800, a control at (10,20)
			' gets 20*800+10 = 16010 and one at (700,5) gets 4700, so the second control tabs
			' first.
			B(Counter) = A(Counter).Position.Y * A(Counter).Container.Box.Size.Width + A(Counter).Position.X
			Counter += 1
		End While

		' The arrays are trimmed so that the unused zero keys and empty slots do not sort ahead of
		' the real controls.
		ReDim Preserve B(Counter - 1)
		ReDim Preserve A(Counter - 1)

		' Array.Sort(keys, items) reorders A in step with B. Controls with equal keys end up in no
		' guaranteed order.
		Array.Sort(B, A)

		For I = 0 To Counter - 1
			OffsetIndex += 1
			A(I).TabIndex = OffsetIndex
		Next

	End Sub

	''' <summary>
	''' The first search result is discarded. The search is repeated after LeaveFocus so it sees any
	''' state that leaving focus changed.
	''' </summary>
	Public Sub GotoPreviousTab()
		Dim cn As Control = FindPreviousTabControl()
		LeaveFocus()
		cn = FindPreviousTabControl()
		If cn Is Nothing Then cn = Me
		cn.SetFocus()
	End Sub

	Public Sub GotoNextTab()
		Dim cn As Control = FindNextTabControl()
		LeaveFocus()
		cn = FindNextTabControl()
		If cn Is Nothing Then cn = Me
		cn.SetFocus()
	End Sub

	''' <summary>
	''' Only siblings with TabIndex &gt; 0 that are tab stops, enabled, visible and focusable are
	''' candidates. Example: with its own index 3 and siblings at 1, 4 and 7, it picks 4. With its
	''' own index 7 nothing is higher, so it wraps to 1. If neither result is another control, it
	''' asks the parent, and otherwise returns Me.
	''' </summary>
	Public Function FindNextTabControl() As Control
		Dim I As Integer
		Dim c As Forms.Control
		Dim Nearest As Control
		Dim Diff As Integer = Integer.MaxValue
		Dim LowestHigher As Control
		Dim LowestIndex As Integer = Integer.MaxValue
		Dim Max As Integer

		' Top-level controls search the page's control list, while child controls search their
		' parent's children.
		If m_Parent Is Nothing Then
			Max = Container.Page.ControlCount - 1
		Else
			Max = m_Parent.m_ChildCount - 1
		End If
		For I = 0 To Max
			If Parent Is Nothing Then
				c = Container.Page.Control(I)
			Else
				c = m_Parent.m_Children(I)
			End If
			If c.TabIndex > 0 AndAlso c.TabStop AndAlso c.Enabled AndAlso c.Visible AndAlso c.CanReceiveFocus Then
				' The strict comparison skips controls that share this TabIndex, including Me.
				If c.TabIndex > m_TabIndex AndAlso (c.TabIndex - m_TabIndex) < Diff Then
					Nearest = c
					Diff = c.TabIndex - m_TabIndex
				End If
				' Despite its name, this tracks the lowest eligible index overall, which is used
				' for wrap-around.
				If c.TabIndex < LowestIndex Then
					LowestHigher = c
					LowestIndex = c.TabIndex
				End If
			End If
		Next
		If Nearest IsNot Nothing AndAlso Nearest IsNot Me Then
			FindNextTabControl = Nearest
			Exit Function
		End If
		If LowestHigher IsNot Nothing AndAlso LowestHigher IsNot Me Then
			FindNextTabControl = LowestHigher
			Exit Function
		End If
		' The parent's result is used only when it is some control other than the parent itself.
		If Parent IsNot Nothing Then
			Nearest = ParentControl.FindNextTabControl
			If Nearest IsNot ParentControl Then
				FindNextTabControl = Nearest
				Exit Function
			End If
		End If
		FindNextTabControl = Me
	End Function

	''' <summary>
	''' Mirrors FindNextTabControl: it takes the closest lower TabIndex, else wraps to the highest.
	''' Example: with its own index 4 and siblings at 1, 4 and 7, it picks 1. With its own index 1,
	''' it wraps to 7.
	''' </summary>
	Public Function FindPreviousTabControl() As Control
		Dim I As Integer
		Dim c As Forms.Control
		Dim Nearest As Control
		Dim Diff As Integer = Integer.MaxValue
		Dim HighestLower As Control
		' Starting at 0 lets any candidate (TabIndex ≥ 1) become the highest.
		Dim HighestIndex As Integer = 0
		Dim Max As Integer

		If m_Parent Is Nothing Then
			Max = Container.Page.ControlCount - 1
		Else
			Max = m_Parent.m_ChildCount - 1
		End If
		For I = 0 To Max
			If Parent Is Nothing Then
				c = Container.Page.Control(I)
			Else
				c = m_Parent.m_Children(I)
			End If
			If c.TabIndex > 0 AndAlso c.TabStop AndAlso c.Enabled AndAlso c.Visible AndAlso c.CanReceiveFocus Then
				If c.TabIndex < m_TabIndex AndAlso (m_TabIndex - c.TabIndex) < Diff Then
					Nearest = c
					Diff = m_TabIndex - c.TabIndex
				End If
				If c.TabIndex > HighestIndex Then
					HighestLower = c
					HighestIndex = c.TabIndex
				End If
			End If
		Next

		If Nearest IsNot Nothing AndAlso Nearest IsNot Me Then
			FindPreviousTabControl = Nearest
			Exit Function
		End If
		If HighestLower IsNot Nothing AndAlso HighestLower IsNot Me Then
			FindPreviousTabControl = HighestLower
			Exit Function
		End If
		If Parent IsNot Nothing Then
			Nearest = ParentControl.FindPreviousTabControl
			If Nearest IsNot ParentControl Then
				FindPreviousTabControl = Nearest
				Exit Function
			End If
		End If
		FindPreviousTabControl = Me
	End Function

	Public Property MustNotSave As Boolean
		<DebuggerStepThrough()>
		Get
			MustNotSave = m_DoNotSave
		End Get
		<DebuggerStepThrough()>
		Set(value As Boolean)
			m_DoNotSave = value
		End Set
	End Property
	''' <summary>
	''' Writes the record that SetLayoutStream reads back field by field. Any new field needs a
	''' higher version than 18, and the reader must check for that version before reading it. In
	''' edit mode, the stored size and the anchor distances are refreshed from the current rectangle
	''' first.
	''' </summary>
	Friend Sub GetLayoutStream(ByRef Writer As BinaryWriter)

		If Container.Editmode Then OriginalSize = Size

		Writer.Write(18)
		Writer.Write(m_CustomLayoutVersion)
		Writer.Write(m_GUID)
		Writer.Write(m_Name)
		Writer.Write(m_Visible)
		Writer.Write(m_DefaultEnabled)
		Writer.Write(m_DefaultVisible)
		Writer.Write(m_TabStop)
		Writer.Write(m_TabIndex)
		' BinaryWriter.Write(String) rejects Nothing, so a missing key is written as an empty
		' string.
		If m_ContextHelpKey Is Nothing Then
			Writer.Write("")
		Else
			Writer.Write(m_ContextHelpKey)
		End If
		If Container.Editmode Then
			m_Anchor.CalculateDistances(Name & ".OnSave", m_Container.GetRectangle, Rect)
		End If
		m_Anchor.WriteToStream(Writer)

		Writer.Write(m_Position.X)
		Writer.Write(m_Position.Y)
		Writer.Write(m_OriginalSize.Width)
		Writer.Write(m_OriginalSize.Height)
		Writer.Write(If(m_LayoutHint, ""))
		' A 0 is written when user-setting versions are unsupported. This keeps the field present
		' for readers of version 15 and above.
		If SupportsUserSettingVersions() Then
			Writer.Write(m_RequiredUserSettingsVersion)
		Else
			Writer.Write(0)
		End If
		Writer.Write(m_Z)

        m_Protector.WriteToStream(Writer)


		Dim I As Integer
		' There are exactly three tags, matching the reader's loop.
		For I = 0 To 2
			If m_Tags(I) Is Nothing Then
				Writer.Write("")
			Else
				Writer.Write(m_Tags(I))
			End If
		Next
		m_HotKey.WriteToStream(Writer)
		Writer.Write(m_AvailablePlattform)
		Writer.Write(m_AvailableWeb)
		'custom
		Dim Ms As New IO.MemoryStream
		Dim Temp As New BinaryWriter(Ms)
		OnGetLayoutStream(Temp)
		Dim B(CInt(Ms.Length)) As Byte
		Ms.Seek(0, IO.SeekOrigin.Begin)
		Ms.Read(B, 0, CInt(Ms.Length))
		Writer.Write(B.Length)
		Writer.Write(B)
		Temp.Close()
		Ms.Close()
	End Sub

	''' <summary>
	''' Override this to append subclass fields. OnSetLayoutStream must read them in the same order,
	''' using CustomLayoutVersion to tell formats apart.
	''' </summary>
	Protected Overridable Sub OnGetLayoutStream(ByRef Writer As BinaryWriter)

	End Sub

	''' <summary>
	''' Reads the fields in writer order and uses the stored version Vers to decide which fields
	''' exist, so older records still load. It returns False only when the subclass block throws.
	''' After reading, it applies defaults, the anchor rectangle, the minimum size, context help and
	''' user settings, then calls OnResize and OnMove.
	''' </summary>
	Friend Function SetLayoutStream(ByRef Reader As BinaryReader) As Boolean
		Dim I As Integer
		Dim Vers As Integer = Reader.ReadInt32
		Dim ErrFlag As Boolean
		Dim J As Integer

		m_LayoutVersion = Vers
		m_CustomLayoutVersion = Reader.ReadInt32

		' GUIDs exist only from version 10 on. Older records disable the GUID, so the GUID
		' property returns "".
		If Vers > 9 Then
			m_GUID = Reader.ReadString
		Else
			m_GUIDEnabled = False
		End If

		Dim Str As String = Reader.ReadString

		' If the host's Rename throws, the host supplies a fresh name for this type, and the loop
		' retries until a rename succeeds.
		If Container.Host IsNot Nothing Then
			Dim done As Boolean
			While Not done
				Try
					Str = Container.Host.Rename(m_Name, Str)
					done = True
				Catch
					Str = Container.Host.GetNewName(Me.GetType)
				End Try
			End While
		End If

		' OnNameChange runs while m_Name still holds the old name.
		If Str <> m_Name Then
			OnNameChange(Str)
		End If

		m_Name = Str
		m_Visible = Reader.ReadBoolean
		m_DefaultEnabled = True
		m_DefaultVisible = True
		' Versions 6+ add DefaultEnabled, TabStop and TabIndex, and 9+ add DefaultVisible.
		' Versions 7–10 stored 100 strings, which are skipped; 11+ stores the help key instead.
		If Vers > 5 Then
			m_DefaultEnabled = Reader.ReadBoolean
			If Vers > 8 Then
				m_DefaultVisible = Reader.ReadBoolean
			End If
			m_TabStop = Reader.ReadBoolean
			m_TabIndex = Reader.ReadInt32
			If Vers > 6 Then
				If Vers < 11 Then
					' These strings are read and discarded only to keep the reader aligned.
					For I = 0 To 99
						Reader.ReadString()
					Next
				Else
					m_ContextHelpKey = Reader.ReadString
				End If
			End If

		End If
		m_Anchor.ReadFromStream(Reader, Vers, m_Name)

		Dim X As Integer = Reader.ReadInt32
		Dim Y As Integer = Reader.ReadInt32
		Dim W As Integer = Reader.ReadInt32
		Dim H As Integer = Reader.ReadInt32
		' Older records convert their coordinates with integer division. Below version 17, Y gains
		' 2 per 18 units, so 90 becomes 90 + 5*2 = 100. Below 18, inside a Container, Y then drops
		' by 15 when the result stays positive, so 100 becomes 85.
		If m_LayoutVersion < 17 Then
			Y += (Y \ 18) * 2
		End If
		If m_LayoutVersion < 18 AndAlso TypeOf (Container) Is Container AndAlso Y - 15 > 0 Then
			Y -= 15
		End If
		If Vers >= 14 Then
			m_LayoutHint = Reader.ReadString
		End If
		If Vers >= 15 Then
			m_RequiredUserSettingsVersion = Reader.ReadInt32
			CheckRequiredUserSettingVersion()
		End If
		m_Position = New Point(X, Y)
		m_Size = New Size(W, H)
		OriginalSize = New Size(W, H)
		' For anchored controls, the stored X, Y, W and H are replaced by a rectangle rebuilt from
		' the anchor distances and the current container rectangle.
		If m_Anchor.Active Then
			Dim R As Rectangle = m_Anchor.GetRect(Name & ".SetLayoutStream", m_Container.GetRectangle, Rect)
			m_Position = R.Location
			m_Size = R.Size
		End If
		' Both dimensions are clamped up to the style's MinControlSize.
		If m_Size.Width < Application.CurrentStyle.Metrics.MinControlSize Then
			m_Size.Width = Application.CurrentStyle.Metrics.MinControlSize
		End If
		If m_Size.Height < Application.CurrentStyle.Metrics.MinControlSize Then
			m_Size.Height = Application.CurrentStyle.Metrics.MinControlSize
		End If

		If Vers > 2 Then
			m_Z = Reader.ReadInt32
		End If
		'can't use formhost.bulkprotectiontest, because the host changes during layoutdesign
		If Vers > 4 Then
			m_Protector = New Protector(Container, Me)
			m_Protector.ReadFromStream(Reader)
			m_Protector.CheckProtected(RoleProtector.ProtectionLevel.ReadWrite)
		ElseIf Vers > 3 Then
			Reader.ReadInt32()
		End If
		If Vers > 7 Then
			For I = 0 To 2
				m_Tags(I) = Reader.ReadString
			Next
		End If

		If Vers > 12 Then
			m_HotKey.ReadFromStream(Reader)
		End If
		' Versions 6–8 read DefaultEnabled, but it is forced back to True here.
		If Vers < 9 Then
			m_DefaultEnabled = True
			m_DefaultVisible = True
		End If

		If Vers < 16 Then
			m_AvailablePlattform = True
			m_AvailableWeb = True
		Else
			m_AvailablePlattform = Reader.ReadBoolean
			m_AvailableWeb = Reader.ReadBoolean
		End If

		' Enabled is reset to its default, and the event fires only on a real change. Visible is
		' also reset to its default, without an event, overriding the value read earlier.
		Dim InternalChanged As Boolean = m_Enabled <> m_DefaultEnabled
		m_Enabled = m_DefaultEnabled
		If InternalChanged Then RaiseEvent PropertyChanged(Me, "Enabled")

		m_Visible = m_DefaultVisible

		'custom
		Dim Len As Integer = Reader.ReadInt32
		Dim B() As Byte = Reader.ReadBytes(Len)
		Dim Ms As New IO.MemoryStream(B)
		Dim Temp As New BinaryReader(Ms)
		Try
			OnSetLayoutStream(Temp)
		Catch ex As Exception
			ErrFlag = True
			TraceError(ex)
		End Try
		Temp.Close()
		Ms.Close()
		SetContextHelp()
		' User settings are loaded only when the container has a BusinessItem.
		If Not Container.BusinessItem Is Nothing Then
			OnLoadUserSettings()
		End If
		' These run last so subclasses see the final position and size.
		OnResize(m_Position, m_Size)
		OnMove(m_Position, m_Size)
		Return Not ErrFlag
	End Function
	Protected Overridable Sub OnSetLayoutStream(ByRef Reader As BinaryReader)
	End Sub

	''' <summary>
	''' Resolves the help key into the caption shown as context help. It runs after loading and
	''' whenever the key changes.
	''' </summary>
	Private Sub SetContextHelp()
		m_CurrentContextHelp = GetCaptionByKey(m_ContextHelpKey)
	End Sub
	Public Property ContextHelpKey As String
		Get
			ContextHelpKey = m_ContextHelpKey
		End Get
		Set(ByVal value As String)
			m_ContextHelpKey = value
			SetContextHelp()
		End Set
	End Property
	'############################################################################################################
	'host events
	Friend Sub HostInit()
		Dim E As Exception
		Try
			OnHostInit()
			If m_LayoutVersion < 12 Then
				m_Anchor.CalculateDistances(Name & ".HostInit", m_Container.GetRectangle, Rect)
			End If
		Catch E
			TraceError(E)
		End Try
	End Sub

	Protected Overridable Sub OnHostInit()
	End Sub

	Public ReadOnly Property ParentControl As Control
		Get
			ParentControl = m_Parent
		End Get
	End Property
	Friend Property Parent As Control
		<DebuggerStepThrough()>
		Get
			Parent = m_Parent
		End Get
		Set(ByVal value As Control)
			m_Parent = value
		End Set
	End Property

	'############################################################################################################
	'Identification

	'###############################################################################################
	'Identification and Hierarchy
	Public ReadOnly Property GUID As String
		Get
			If m_GUIDEnabled Then GUID = m_GUID Else GUID = ""
		End Get
	End Property

	''' <summary>
	''' Renames go through the host, and the name the host returns is what is stored. Without a
	''' host, the new value is ignored.
	''' </summary>
	Public Property Name As String
		<DebuggerStepThrough()>
		Get
			If m_Name Is Nothing Then Name = "" Else Name = m_Name
		End Get
		Set(ByVal value As String)
			If m_Name <> value Then
				If m_Container.Host IsNot Nothing Then
					Dim ret As String = m_Container.Host.Rename(m_Name, value)
					OnNameChange(ret)
					m_Name = ret
					RaiseEvent PropertyChanged(Me, "Name")
				End If
			End If
		End Set
	End Property
	''' <summary>
	''' Walks up the parent chain and returns the name of the topmost control.
	''' </summary>
	Public ReadOnly Property ParentControlName As String
		<DebuggerStepThrough()>
		Get
			If Parent Is Nothing Then
				ParentControlName = Name
			Else
				ParentControlName = Parent.ParentControlName
			End If
		End Get
	End Property
	''' <summary>
	''' Exceptions from a single control are swallowed so the style change still reaches the other
	''' handlers.
	''' </summary>
	Private Sub m_Portal_DesignStyleChanged() Handles m_Portal.DesignStyleChanged
		Try
			OnDesignStyleChanged()
		Catch ex As Exception

		End Try

	End Sub

	Public Overridable Sub OnDesignStyleChanged()
		SetDrawBackColor(Application.CurrentInstance.CurrentStyle.Colors.GetColor("Container"))
		Refresh()
	End Sub

	''' <summary>
	''' Hiding a focused control kills its focus first. Showing paints at once, unless painting is
	''' inhibited, and raises Show. Hiding repaints the uncovered area on the parent or container
	''' and raises Hide. ProcessVisibility runs last in both cases.
	''' </summary>
	Public Property Visible As Boolean
		<DebuggerStepThrough()>
		Get
			Visible = m_Visible
		End Get
		Set(ByVal value As Boolean)
			If m_Visible <> value Then
				If m_Visible Then
					If HasFocus() Then
						KillFocus()
					End If
				End If
				m_Visible = value
				If TypeOf m_Container Is Container Then
					CType(m_Container, Container).SetHeightExternal
				End If
				If m_Visible Then
					If Not InhibitRefreshPaint Then
						Dim G As Graphics = m_Container.CreateGraphics
						If G IsNot Nothing Then
							Try
								Paint(G)
							Finally
								G.Dispose()
							End Try
						End If
					End If
					RaiseEvent Show(Me)
				Else
					If m_Parent IsNot Nothing Then
						If Not Rect.IsEmpty Then
							m_Parent.Refresh(Rect)
						End If
					Else
						m_Container.Refresh(Rect)
					End If
					RaiseEvent Hide(Me)
				End If
				ProcessVisibility()
			End If
		End Set
	End Property

	Protected Sub RaiseVisibilityEvent()
		If Visible Then
			RaiseEvent Show(Me)
		Else
			RaiseEvent Hide(Me)
		End If
	End Sub

	''' <summary>
	''' When disabling, focus and the host's active chain must be released first, or this throws.
	''' The value is stored only after both steps succeed, so a throw leaves Enabled unchanged.
	''' </summary>
	Public Property Enabled As Boolean
		<DebuggerStepThrough()>
		Get
			Enabled = m_Enabled
		End Get
		Set(ByVal value As Boolean)
			If m_Enabled <> value Then
				If Not value Then
					If HasFocus() Then
						FormHost.FocusControl = Nothing
						If FormHost.FocusControl IsNot Nothing Then
							Throw New Exception("unable to leave focus")
						End If
					End If
					If Container IsNot Nothing Then
						If Container.Host IsNot Nothing Then
							If Container.Host.ActiveControl Is Me Then
								Try
									Container.Host.DeActivateChain()
								Catch
									Throw New Exception("unable to leave control")
								End Try
							End If
						End If
					End If
				End If
				m_Enabled = value
				RaiseEvent PropertyChanged(Me, "Enabled")
				Refresh()
			End If
		End Set
	End Property
	''' <summary>
	''' Setting the index does not renumber other controls. Any value of 0 or below removes the
	''' control from tab navigation.
	''' </summary>
	Public Property TabIndex As Integer
		<DebuggerStepThrough()>
		Get
			TabIndex = m_TabIndex
		End Get
		Set(ByVal value As Integer)
			m_TabIndex = value
		End Set
	End Property

	Public Property TabStop As Boolean
		<DebuggerStepThrough()>
		Get
			TabStop = m_TabStop
		End Get
		Set(ByVal value As Boolean)
			m_TabStop = value
		End Set
	End Property

	Public Property StickyFocus As Boolean
		Get
			Return m_StickyFocus
		End Get
		Set(value As Boolean)
			m_StickyFocus = value
		End Set
	End Property

	''' <summary>
	''' Returns Nothing when no drawing surface exists.
	''' </summary>
	Public Function GetBitmap() As Bitmap
		If m_Draw IsNot Nothing Then
			Return m_Draw.GetBitmap
		End If
	End Function

	''' <summary>
	''' Starts at this control's host, or at itself if it is a FormHost, and climbs the
	''' Container.Host links to the outermost host.
	''' </summary>
	Friend Function GetRootHost() As FormHost
		Dim h As FormHost
		If TypeOf Me Is FormHost Then
			h = CType(Me, FormHost)
		Else
			h = Container.Host
		End If
		While h IsNot Nothing AndAlso h.Container IsNot Nothing AndAlso h.Container.Host IsNot Nothing
			h = h.Container.Host
		End While
		Return h
	End Function
	Public Function CreateGraphics() As Graphics
		If m_Draw Is Nothing Then
			Return Nothing
		End If
		Return m_Draw.CreateGraphics
	End Function
	Public ReadOnly Property DefaultEnabled As Boolean
		<DebuggerStepThrough()>
		Get
			DefaultEnabled = m_DefaultEnabled
		End Get
	End Property

	Public ReadOnly Property DefaultVisible As Boolean
		<DebuggerStepThrough()>
		Get
			DefaultVisible = m_DefaultVisible
		End Get
	End Property

	''' <summary>
	''' Rect is in container coordinates, unlike Position, which is relative to the parent. The
	''' setter moves first, then resizes, then always recomputes the anchor distances.
	''' </summary>
	Public Property Rect As Rectangle
		<DebuggerStepThrough()>
		Get
			Rect = New Rectangle(m_Position, m_Size)
		End Get
		Set(ByVal NewValue As Rectangle)
			Position = NewValue.Location
			Size = NewValue.Size
			Size = NewValue.Size
			m_Anchor.CalculateDistances(Name & ".set_Rect", m_Container.GetRectangle, Rect)
		End Set
	End Property

	''' <summary>
	''' Shifts Rect down by the container's page-rows area. Example: Y = 40 with an area height of
	''' 25 draws at Y = 65.
	''' </summary>
	Public ReadOnly Property DrawingRectangle As Rectangle
		Get
			Return New Rectangle(Rect.X, Rect.Y + If(Container IsNot Nothing, Container.PageRowsAreaHeight, 0), Rect.Width, Rect.Height)
		End Get
	End Property


	Protected Property Cursor As Windows.Forms.Cursor
		Get
			Return m_Cursor
		End Get
		Set(value As Windows.Forms.Cursor)
			' Nothing is replaced by the default cursor before the container's box cursor is
			' updated.
			If value Is Nothing Then
				value = Windows.Forms.Cursors.Default
			End If
			m_Cursor = value
			If Container IsNot Nothing Then
				Container.SetBoxCursor()
			End If
		End Set
	End Property

	Public Property Anchor As Anchor
		<DebuggerStepThrough()>
		Get
			Anchor = m_Anchor
		End Get
		Set(ByVal value As Anchor)
			' The new anchor's distances are computed at once from the current rectangle.
			m_Anchor = value
			m_Anchor.CalculateDistances(Name & ".Anchor", m_Container.GetRectangle, Rect)
		End Set
	End Property

	Public ReadOnly Property Container As ControlContainer
		<DebuggerStepThrough()>
		Get
			Container = m_Container
		End Get
	End Property

	Friend Property PageIndex As Integer
		<DebuggerStepThrough()>
		Get
			PageIndex = m_PageNo
		End Get
		Set(ByVal value As Integer)
			m_PageNo = value
		End Set
	End Property

	''' <summary>
	''' Example: with the parent at (100,50), an m_Position of (130,70) reads as (30,20), and
	''' setting (10,10) stores (110,60).
	''' </summary>
	Public Property Position As Point
		<DebuggerStepThrough()>
		Get
			If m_Parent IsNot Nothing Then
				Position = New Point(m_Position.X - m_Parent.m_Position.X, m_Position.Y - m_Parent.m_Position.Y)
			Else
				Position = m_Position
			End If
		End Get
		Set(ByVal value As Point)
			Dim OldPosition As Point = m_Position
			Dim Rnew1 As New Rectangle(OldPosition.X, OldPosition.Y, m_Size.Width, m_Size.Height)
			If m_Parent IsNot Nothing Then
				m_Position = New Point(value.X + m_Parent.m_Position.X, value.Y + m_Parent.m_Position.Y)
			Else
				m_Position = value
			End If
			' Top-level controls always get the move notification and repaint, even when the
			' position is unchanged. Child controls get them only when the position actually
			' changes. The old area is repainted and the new Rect is invalidated on the box.
			If Parent Is Nothing OrElse Not OldPosition.Equals(m_Position) Then
				BeforeOnMove(m_Position, m_Size)
				If Not m_InhibitRefreshPaint Then
					If m_Parent IsNot Nothing Then
						m_Parent.InvalidateDisplay(Rnew1)
					ElseIf m_Container IsNot Nothing Then
						m_Container.Refresh(Rnew1)
					End If
					If Container IsNot Nothing AndAlso Container.Box IsNot Nothing Then Container.Box.Invalidate(Rect)
				End If
			End If
			' Anchor distances are recomputed only while the container requests it.
			If m_Container IsNot Nothing Then
				If m_Container.m_needRecalcAnchor Then
					m_Anchor.CalculateDistances(Name & ".set_Position", m_Container.GetRectangle, Rect)
				End If
			End If
		End Set
	End Property
	Public ReadOnly Property PositionInContainer As Point
		Get
			Return m_Position
		End Get
	End Property

	Public Overridable ReadOnly Property GetDefaultSize As Size
		Get
			Return m_DefaultSize
		End Get
	End Property

	Public Sub SetDefaultSize(Value As Size)
		m_DefaultSize = Value
	End Sub

	''' <summary>
	''' The getter returns the default size when the control is anchored both top and bottom, and
	''' the current size otherwise. The setter stores m_OriginalSize, which the getter does not read
	''' but GetLayoutStream writes.
	''' </summary>
	Public Property OriginalSize As Size
		<DebuggerStepThrough()>
		Get
			If Anchor.Top AndAlso Anchor.Bottom Then
				OriginalSize = GetDefaultSize
			Else
				OriginalSize = Me.Size
			End If
		End Get
		Set(ByVal value As Size)
			m_OriginalSize = value
		End Set
	End Property

	''' <summary>
	''' Clamping and repainting happen only when a container exists. On a real change, it notifies,
	''' recomputes container heights and invalidates itself. It then repaints the old area, or only
	''' invalidates it on the box while painting is inhibited.
	''' </summary>
	Public Property Size As Size
		Get
			Size = m_Size
		End Get
		Set(ByVal value As Size)
			Dim OldSize As Size = m_Size
			Dim OldRect As Rectangle = Rect
			m_Size = value
			If m_Container IsNot Nothing Then
				'size constraint
				If m_Size.Width < m_Container.App.CurrentStyle.Metrics.MinControlSize Then
					m_Size.Width = m_Container.App.CurrentStyle.Metrics.MinControlSize
				End If
				If m_Size.Height < m_Container.App.CurrentStyle.Metrics.MinControlSize Then
					m_Size.Height = m_Container.App.CurrentStyle.Metrics.MinControlSize
				End If
				If Not OldSize.Equals(m_Size) Then
					BeforeOnResize(m_Position, m_Size)
					If TypeOf m_Container Is Container Then
						CType(m_Container, Container).Containers.RecomputeHeights()
					End If
					InvalidateDisplay()
					If Not m_InhibitRefreshPaint Then
						If m_Parent IsNot Nothing Then
							m_Parent.InvalidateDisplay(OldRect)
						Else
							'Display
							m_Container.Refresh(OldRect)
						End If
					Else
						'Display
						Container.Box.Invalidate(OldRect)
					End If
				End If
				If m_Container.m_needRecalcAnchor Then
					m_Anchor.CalculateDistances(Name & ".set_Size", m_Container.GetRectangle, Rect)
				End If
			End If
		End Set
	End Property

	''' <summary>
	''' A change is passed down to the children, and through them recursively.
	''' </summary>
	Friend Property InhibitRefreshPaint As Boolean
		Get
			Return m_InhibitRefreshPaint
		End Get
		Set(value As Boolean)
			If m_InhibitRefreshPaint <> value AndAlso
			 m_ChildCount > 0 Then
				For I As Int32 = 0 To m_ChildCount - 1
					m_Children(I).InhibitRefreshPaint = value
				Next
			End If
			m_InhibitRefreshPaint = value
		End Set
	End Property
	Friend Property InhibitRaiseEvents As Boolean
		Get
			Return m_InhibitRaiseEvents
		End Get
		Set(value As Boolean)
			m_InhibitRaiseEvents = value
		End Set
	End Property
	Public ReadOnly Property SizeableHorizontal As Boolean
		Get
			Return m_SizeableHorizontal
		End Get
	End Property

	Public ReadOnly Property SizeableVertical As Boolean
		Get
			Return m_SizeableVertical
		End Get
	End Property
	Protected WriteOnly Property IsSizeableHorizontal As Boolean
		Set(value As Boolean)
			m_SizeableHorizontal = value
		End Set
	End Property
	Protected WriteOnly Property IsSizeableVertical As Boolean
		Set(value As Boolean)
			m_SizeableVertical = value
		End Set
	End Property
	Protected Property UseMemoryBitmap As Boolean
		Get
			Return m_Draw.UseMemBitmap
		End Get
		Set(value As Boolean)
			m_Draw.UseMemBitmap = value
		End Set
	End Property

	Protected Property BackColor As Color
		Get
			Return m_Draw.BackColor
		End Get
		Set(value As Color)
			m_Draw.BackColor = value
		End Set
	End Property
	''' <summary>
	''' The menu item is created once and cached. Its key is the control name, with the parent's
	''' name and a dot in front for child controls, and an existing item with that key is reused.
	''' </summary>
	Public ReadOnly Property MenuItem As MenuItem
		Get
			If m_MyMenuItem IsNot Nothing Then
				Return m_MyMenuItem
			End If
			Dim str As String
			If m_Parent Is Nothing Then
				str = m_Name
			Else
				If Parent IsNot Nothing Then
					str = Parent.Name & "." & m_Name
				Else
					str = "Item"
				End If
			End If
			Dim ms As Menus = GetMenus()
			Dim mi As MenuItem
			If ms.KeyExists(str) Then
				mi = ms(str)
			Else
				mi = ms.Add(str)
			End If
			mi.InheritKey = True
			m_MyMenuItem = mi
			Return mi
		End Get
	End Property

	''' <summary>
	''' IntelliSense items are pasted before the generic click handling runs. Exceptions are
	''' reported as fatal errors through the BusinessItem, or swallowed when there is none.
	''' </summary>
	Private Sub m_MyMenuItem_OnClick(ByVal sender As MenuItem, ByVal Button As Windows.Forms.MouseButtons) Handles m_MyMenuItem.OnClick
		Try
			If ispc IsNot Nothing AndAlso ispc.IsIntelliSenseItem(sender.Key) Then
				PasteIntelliSense(sender.Key)
			End If
			OnMenuItemClickInternal(sender, Button)
		Catch ex As Exception
			If Container.BusinessItem IsNot Nothing Then Container.BusinessItem.ExecuteAsInteractive(Sub(ip As IInteractive) ip.FatalError(ex), Me)
		End Try
	End Sub

	Private Sub m_MyMenuItem_OnAdditionalButtonClicked(sender As MenuItem, ButtonKey As String) Handles m_MyMenuItem.OnAdditionalButtonClicked
		Try
			OnMenuItemAdditionalButtonClicked(sender, ButtonKey)
		Catch ex As Exception
		End Try
	End Sub

	Protected Overridable Sub OnMenuItemAdditionalButtonClicked(sender As MenuItem, ButtonKey As String)

	End Sub

	Private Sub m_MyMenuItem_OnMenuItemAutoComplete(sender As MenuItem, ev As ControlEventArg) Handles m_MyMenuItem.OnMenuItemAutoComplete
		Try
			OnMenuItemAutoComplete(sender, ev)
		Catch ex As Exception
		End Try
	End Sub
	Protected Overridable Sub OnMenuItemAutoComplete(sender As MenuItem, ev As ControlEventArg)

	End Sub

    Protected Friend Overridable Sub OnMenuItemClickInternal(sender As MenuItem, Button As Windows.Forms.MouseButtons)
        OnMenuItemClick(sender.Key, Button)
    End Sub


    Protected Overridable Sub OnMenuItemClick(Key As String, button As Windows.Forms.MouseButtons)

	End Sub

	Protected Property CustomLayoutVersion As Integer
		Get
			CustomLayoutVersion = m_CustomLayoutVersion
		End Get
		Set(ByVal value As Integer)
			m_CustomLayoutVersion = value
		End Set
	End Property

	Protected Property DrawClip() As Rectangle
		Get
			DrawClip = m_DrawClipRect
		End Get
		Set(ByVal value As Rectangle)
			m_DrawClipRect = value
		End Set
	End Property

	Protected ReadOnly Property Application As Application
		<DebuggerStepThrough()>
		Get
			Application = m_Container.App
		End Get
	End Property

	''' <summary>
	''' Returns "" for an index at or beyond the tag count, and for an unset tag.
	''' </summary>
	Default Public ReadOnly Property Tag(ByVal index As Integer) As String
		Get
			If index >= m_Tags.Length Then
				Tag = ""
			Else
				If m_Tags(index) Is Nothing Then
					Tag = ""
				Else
					Tag = CStr(m_Tags(index))
				End If
			End If
		End Get
	End Property
	''' <summary>
	''' Indexes beyond the tag count are silently ignored.
	''' </summary>
	Public WriteOnly Property LayoutTag(ByVal index As Integer) As String
		Set(ByVal Value As String)
			If index < m_Tags.Length Then
				m_Tags(index) = Value
			End If
		End Set
	End Property

	''' <summary>
	''' Changes go through the overridable OnSelectedItemIDChanged, so a subclass can alter or
	''' refuse the new ID. The base version stores it and raises the event.
	''' </summary>
	Public Property SelectedItemID As Long
		Get
			Return m_SelectedItemID
		End Get
		Set(value As Long)
			If value <> m_SelectedItemID Then
				OnSelectedItemIDChanged(value)
			End If
		End Set
	End Property

	Protected Overridable Sub OnSelectedItemIDChanged(NewValue As Long)
		SetSelectedItemID(NewValue)
	End Sub

	Protected Sub SetSelectedItemID(ID As Long)
		If m_SelectedItemID <> ID Then
			m_SelectedItemID = ID
			RaiseEvent SelectedItemIDChanged(Me, m_SelectedItemID)
		End If
	End Sub

	Protected Sub RaiseSelectionChangedEvent()
		RaiseEvent SelectionChanged(Me)
	End Sub
	Protected Function GetTable(Statement As String) As Table
		Return Container.BusinessItem.MapGetTable(Statement)
	End Function

	Protected Function GetTables(Statements As String()) As Table()
		Return Container.BusinessItem.MapGetTables(Statements)
	End Function


	''' <summary>
	''' If the stored version is lower than the required one, all user settings under this control's
	''' GUID prefix are removed. Example: stored 2 and required 3 clears them. The required version
	''' is then stored.
	''' </summary>
	Protected Sub CheckRequiredUserSettingVersion()
		If Not SupportsUserSettingVersions() Then Exit Sub
		If UserSettings.GetInteger(GUID & "_RequiredUserSettingsVersion") < m_RequiredUserSettingsVersion Then
			UserSettings.RemoveAllValuesByPrefix(GUID)
		End If
		UserSettings.SetValue(GUID & "_RequiredUserSettingsVersion", m_RequiredUserSettingsVersion)
	End Sub

	''' <summary>
	''' The incremented value is written on the next save, so the next load clears older settings.
	''' </summary>
	Friend Sub IncrementRequiredUserSettingsVersion()
		If Not SupportsUserSettingVersions() Then Exit Sub
		m_RequiredUserSettingsVersion += 1
	End Sub
	''' <summary>
	''' Returns False by default, so user-setting versioning is off unless a subclass overrides
	''' this.
	''' </summary>
	Public Overridable Function SupportsUserSettingVersions() As Boolean
		Return False
	End Function

End Class

End Namespace
