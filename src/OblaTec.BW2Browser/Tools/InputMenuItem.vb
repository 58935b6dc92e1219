' A text input menu item that can fill an autocomplete list from a background table query. Marking
' a text-change argument for asynchronous resolution bumps a sequence number shared with the item.
' The query then runs through a lazily started AsyncGetTableProvider. When the table comes back,
' DataAvailable passes it to AutoComplete only if the argument still holds the newest number and
' the item is not disposed. Resolve hands the argument back to its input body.
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Controls

Namespace Tools

	Public Class InputMenuItem
		Inherits MenuItem
		Implements IAsyncGetTableConsumer

		Private m_text As String = ""
		Private m_FallbackDefaultValue As String = ""
		''' <summary>
		''' This is the sequence counter for asynchronous lookups, which TextChanged advances and
		''' reads under a lock on this item.
		''' </summary>
		Friend m_seqno As Long = 0

		Private m_UseAutoComplete As Boolean
		Private m_List As ListItems

		Friend Sub New(ByVal Menus As Menus, ByVal Key As String, ByVal Size As Integer)
			MyBase.New(Menus, Key, Size)
		End Sub

		Protected Overrides Sub OnDispose()
			m_List = Nothing
			If m_bgGetter IsNot Nothing Then
				m_bgGetter.Stop()
				m_bgGetter = Nothing
			End If
			MyBase.OnDispose()
		End Sub

		Public Property Text() As String
			Get
				Return m_text
			End Get
			Set(ByVal NewText As String)
				' The change event is raised only when the text really differs.
				If m_text <> NewText Then
					m_text = NewText
					RaisePropertyChangedEvent("Text")
				End If
			End Set
		End Property

		Public Property FallbackDefaultValue() As String
			Get
				Return m_FallbackDefaultValue
			End Get
			Set(ByVal NewFallbackDefaultValue As String)
				If m_FallbackDefaultValue <> NewFallbackDefaultValue Then
					m_FallbackDefaultValue = NewFallbackDefaultValue
					RaisePropertyChangedEvent("FallbackDefaultValue")
				End If
			End Set
		End Property

		Public Property List() As ListItems
			<DebuggerStepThrough()> Get
				Return m_List
			End Get
			Set(ByVal value As ListItems)
				m_List = value
			End Set
		End Property

		Public Property UseAutoComplete() As Boolean
			Get
				Return m_UseAutoComplete
			End Get
			Set(ByVal value As Boolean)
				If m_UseAutoComplete <> value Then
					m_UseAutoComplete = value
					RaisePropertyChangedEvent("UseAutoComplete")
				End If
			End Set
		End Property

		Public Class AsyncDataAvailable
			Inherits ControlEventArg

			Private m_ev As TextChanged
			Private m_t As Table

			Public Sub New(ByVal ev As TextChanged, ByVal t As Table)
				MyBase.New("AsyncDataAvailable", Nothing)
				m_ev = ev
				m_t = t
			End Sub

			Public ReadOnly Property [Event]() As TextChanged
				Get
					Return m_ev
				End Get
			End Property

			Public ReadOnly Property Table() As Table
				Get
					Return m_t
				End Get
			End Property
		End Class

		Public Class TextChanged
			Inherits ControlEventArg
			Private m_ListItems As ListItems
			Private m_ResolvedAsync As Boolean = False
			Private m_InputMenuItem As InputMenuItem
			''' <summary>
			''' This must be set before Resolve is called, because ResolvedNow hands the argument to
			''' it.
			''' </summary>
			Friend m_InputBody As InputBody
			Private m_seqno As Long = 0

			Public ResultsCount As Integer = 0
			Public SearchText As String
			Private m_ShowDropDown As Boolean = True

			Public Sub New(ByVal c As InputMenuItem)
				MyBase.New("TextChanged", Nothing)
				m_InputMenuItem = c
			End Sub

			Public Property ListItems() As ListItems
				Get
					Return m_ListItems
				End Get
				Set(ByVal value As ListItems)
					m_ListItems = value
				End Set
			End Property

			Public ReadOnly Property MenuItem() As InputMenuItem
				Get
					Return m_InputMenuItem
				End Get
			End Property

			Public Property ResolveAsync() As Boolean
				Get
					Return m_ResolvedAsync
				End Get
				Set(ByVal Value As Boolean)
					' Every set, whether true or false, raises the item's counter, and this
					' argument takes the new number, which makes all older arguments invalid. For
					' example, the first lookup gets 1 and the next gets 2. When the first one's
					' table arrives the item holds 2, so Valid is False and the result is dropped.
					m_ResolvedAsync = Value
					SyncLock m_InputMenuItem
						m_InputMenuItem.m_seqno += 1
						m_seqno = m_InputMenuItem.m_seqno
					End SyncLock
				End Set
			End Property

			Public Function Valid() As Boolean
				SyncLock m_InputMenuItem
					' A disposed item invalidates every pending argument.
					If m_InputMenuItem.disposedValue Then Return False
					Return (m_InputMenuItem.m_seqno = m_seqno)
				End SyncLock
			End Function

			Public Sub Resolve()
				' ResolvedNow is run through the application's Invoke rather than directly on the
				' calling thread.
				Application.CurrentInstance.Invoke(New MethodInvoker(AddressOf ResolvedNow), Nothing)
			End Sub

			Private Sub ResolvedNow()
				m_InputBody.ResolvedAsync(Me)
			End Sub

			Public Property ShowDropDown() As Boolean
				Get
					Return m_ShowDropDown
				End Get
				Set(ByVal value As Boolean)
					m_ShowDropDown = value
				End Set
			End Property
		End Class

#Region " bg-object "
		Private disposedValue As Boolean = False        ' Dient zur Erkennung redundanter Aufrufe.

		Public Shadows Event Disposed As IAsyncGetTableConsumer.DisposedEventHandler Implements IAsyncGetTableConsumer.Disposed

		Dim m_bgGetter As AsyncGetTableProvider = Nothing

		Public ReadOnly Property AsyncGetTableProvider() As AsyncGetTableProvider
			<DebuggerStepThrough()> Get
				If m_bgGetter Is Nothing Then
					' The provider is created on first use with ExtraWaitTime 500 and started at
					' once, and later reads reuse the same provider.
					m_bgGetter = New AsyncGetTableProvider(Portal.CurrentInstance)
					m_bgGetter.ExtraWaitTime = 500
					m_bgGetter.Start()
				End If
				Return m_bgGetter
			End Get
		End Property

		Public Sub AsyncGetTable(ByVal consumer As IAsyncGetTableConsumer, ByVal sql As String, ByVal customObj As Object)
			AsyncGetTableProvider.Reset()
			AsyncGetTableProvider.GetTable(consumer, sql, customObj)
		End Sub

		Public Sub AsyncGetTable(ByVal ev As TextChanged, ByVal sql As String)
			AsyncGetTableProvider.Reset()
			' Setting ResolveAsync advances the sequence number before the request goes out.
			' Passing the argument as the custom object lets DataAvailable recover and check it.
			ev.ResolveAsync = True
			AsyncGetTableProvider.GetTable(Me, sql, ev)
		End Sub


		Public Sub DataAvailable(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal t As Table) Implements IAsyncGetTableConsumer.DataAvailable
			' The custom object must be a TextChanged. The other AsyncGetTable overload names its
			' own consumer, so its requests reach this cast only when that consumer is this item.
			Dim ev = DirectCast(customObject, TextChanged)

			If ev.Valid() Then
				Dim e As New AsyncDataAvailable(ev, t)
				AutoComplete(e)
			End If

		End Sub

		Public Sub DataRequestFailed(ByVal AsyncGetTableProvider As AsyncGetTableProvider, ByVal customObject As Object, ByVal ex As System.Exception, ByRef retry As Boolean) Implements IAsyncGetTableConsumer.DataRequestFailed
		End Sub

		' IDisposable
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			If Not Me.disposedValue Then
				If disposing Then
					If m_bgGetter IsNot Nothing Then
						m_bgGetter.Reset()
						m_bgGetter.Stop()
						m_bgGetter = Nothing
					End If
				End If
			End If
			' This is set on every call, whether or not disposing is true, so Valid fails for
			' every later result.
			Me.disposedValue = True
		End Sub
		Public Sub Dispose() Implements IDisposable.Dispose
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
#End Region

	End Class

End Namespace
