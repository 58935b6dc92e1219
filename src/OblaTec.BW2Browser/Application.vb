' Acts as the hub object of the browser client and registers itself as the process-wide current
' instance when constructed. It owns the portal list, the open business items, styles, controls,
' the file manager and the stored credentials. Login runs CheckPortal, then CreatePortal, then the
' portal's own login, then InitializeLogin; Logout saves the portal state and tears it down again.
' Server notifications come in through the Raise* methods, which turn them into events and clear
' registry and filter caches. UI helpers share counters and the first open form to marshal calls,
' pump messages, drive the hourglass cursor, route progress to the splash or start item, and show
' message and input boxes through business items.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Messages
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Transport
Imports OblaTec.BW2Global
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Nortavex
Imports Nortavex.Diagnostics.Extensions


Partial Public Class Application

#Region " Constructor "

    ''' <summary>
    ''' A new GUID per Application object, so two instances in one process never share this
    ''' identifier.
    ''' </summary>
    Friend m_ApplicationGuid As String = Guid.NewGuid().ToString()
    ''' <summary>
    ''' Backing value for ConnectionTimeout; the setter below stores any integer without checking
    ''' it.
    ''' </summary>
    Private m_ConnectionTimeout As Integer = 8000
    ''' <summary>
    ''' Shared by every Application object; each constructor replaces it with a menu bound to the
    ''' newest instance.
    ''' </summary>
    Friend Shared m_Menu As BW2Menu
    Friend m_Portals As Portals
    Private m_portal As Portal
    Private m_DataPath As String

    Friend m_BrowserConnections As BrowserConnections

    Friend m_BusinessItems As BusinessItems
    Friend m_GlobalObjects As New ApplicationGlobalObjects(Me)
    ''' <summary>
    ''' Hashtable.Synchronized makes single reads and writes thread-safe, but enumerating this table
    ''' still needs an explicit lock on its SyncRoot.
    ''' </summary>
    Private m_SharedHashTable As Hashtable = Hashtable.Synchronized(New Hashtable())
    Friend m_BW2HashTable As Hashtable = Hashtable.Synchronized(New Hashtable())
    Friend m_StartItem As BusinessItem
    Private m_TrafficUpdater As New TrafficUpdater
    ''' <summary>
    ''' Keyed by item reference; AddItemCreatedByAction uses Dictionary.Add, so a key can be
    ''' registered only once.
    ''' </summary>
    Friend m_ItemsCreatedByAction As New Dictionary(Of BusinessItem, ActionHistoryInfo())
    ''' <summary>
    ''' Stays False until set; the Interactive setter allows a change only while no business items
    ''' are open.
    ''' </summary>
    Private m_interactive As Boolean = False
    Private m_debug As Boolean = False
    Private m_AuthenticationType As String

    ''' <summary>
    ''' Adding the same business item a second time throws ArgumentException from Dictionary.Add
    ''' instead of replacing the earlier history.
    ''' </summary>
    Public Sub AddItemCreatedByAction(businessItem As BusinessItem, actionHistoryInfos() As ActionHistoryInfo)
        Me.m_ItemsCreatedByAction.Add(businessItem, actionHistoryInfos)
    End Sub

    ''' <summary>
    ''' The menu field is shared and is Nothing until a constructor has run; any exception from Hide
    ''' is swallowed so callers can hide without a guard.
    ''' </summary>
    Public Sub HideMenu()
        Try
            If m_Menu IsNot Nothing Then
                m_Menu.Hide()
            End If
        Catch
        End Try
    End Sub

    Friend m_CurrentStyle As Forms.Style
    Friend m_Controls As Forms.Controls
    Friend m_States As States

    Friend m_FileManager As FileManager
    Friend m_TelephoneHandler As ITelephoneHandler
    Friend m_Splash As Form

    ''' <summary>
    ''' Counts outstanding Hourglass calls; together with m_NoHourglass it decides whether the wait
    ''' cursor shows.
    ''' </summary>
    Friend m_HourglassCount As Integer

    ''' <summary>
    ''' Keys are compared case-insensitively with the invariant culture, so "Tcp" and "TCP" name the
    ''' same connection type.
    ''' </summary>
    Friend ConnectionTypes As IDictionary(Of String, Type) = New Dictionary(Of String, Type)(StringComparer.InvariantCultureIgnoreCase)

    Friend m_AssembyHashCodes As New Hashtable

    Private m_Credentials As Credentials
    Private Shared ReadOnly ts As TraceSource = New TraceSource("LegacyTraceSource")
    Friend Shared m_ControlPlaceDirect As Boolean = True

    ''' <summary>
    ''' Builds every subsystem in a fixed order and loads the current Windows user's credentials. It
    ''' throws when no portal is configured. Any exception is echoed with its stack trace to the
    ''' console and then rethrown, so a failed construction still reaches the caller.
    ''' </summary>
    Public Sub New(StartupPath As String, Optional StartupDLLPath As String = "")
        Try
            ' Set before any subsystem is created, so a constructor below that reads
            ' CurrentInstance gets this object rather than an earlier instance.
            ms_Instance = Me
            m_startupPath = StartupPath
            ' The trailing backslash is required because later paths are appended directly, e.g.
            ' StartupPath "C:\App" gives "C:\App\Data\" and then "C:\App\Data\Credentials\".
            m_DataPath = StartupPath & "\Data\"
            ' An empty DLL path falls back to the WinForms startup directory, which is also the
            ' field's initial value.
            If StartupDLLPath = "" Then
                m_startupDllPath = System.Windows.Forms.Application.StartupPath
            Else
                m_startupDllPath = StartupDLLPath
            End If

            m_Portals = New Portals(Me)
            m_BrowserConnections = New BrowserConnections()
            m_BusinessItems = New BusinessItems(Me)
            m_CurrentStyle = New Forms.Style(Me)
            m_Controls = New Forms.Controls(Me)
            m_States = New States
            m_FileManager = New FileManager(Me)
            ' The file name is the lower-cased Windows user name, e.g. user "Admin" reads
            ' "...\Data\Credentials\admin.dat". Load runs before the Data directory is created
            ' below.
            m_Credentials = New Credentials(Me.m_DataPath & "Credentials\" & System.Environment.UserName.ToLower(CultureInfo.InvariantCulture) & ".dat")
            m_Credentials.Load()

            ' With no portal entries there is nothing to log in to, so construction is aborted
            ' here, after the credentials have already been loaded.
            If m_Portals.Count = 0 Then
                Throw New BW2Exception("Portal configuration missing. Check ""Portals.xml"" in your startup path.")
            End If


            ' Creates the data folder on first run so later file writes under m_DataPath have a
            ' target.
            If Not Directory.Exists(m_DataPath) Then
                Directory.CreateDirectory(m_DataPath)
            End If
            ' The menu is built last, once every subsystem it may reach through this object
            ' exists.
            m_Menu = New BW2Menu(Me)
        Catch ex As Exception
            Console.WriteLine("__________________________________________")
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.StackTrace)
            Console.WriteLine("__________________________________________")
            Throw
        End Try
    End Sub


    ''' <summary>
    ''' Replaces the default value that UserAgent reports.
    ''' </summary>
    Friend Sub SetUserAgent(userAgent As String)
        m_UserAgent = userAgent
    End Sub
#End Region

#Region " DisposeControlLater "

    Private m_UserAgent As String = "BW2Browser 2.2"

    Public ReadOnly Property UserAgent As String
        Get
            Return m_UserAgent
        End Get
    End Property

    ''' <summary>
    ''' Queue of controls waiting for disposal; every access locks on the list itself because
    ''' callers may be on any thread.
    ''' </summary>
    Private m_controlsToDispose As ArrayList = New ArrayList()

    ''' <summary>
    ''' Remove followed by Add keeps a control in the queue at most once and moves it to the end.
    ''' The actual disposal is then pushed through Invoke, which runs it on a live form's UI thread
    ''' when one exists and on the calling thread otherwise. A Nothing control is ignored and
    ''' triggers no disposal pass.
    ''' </summary>
    Public Sub DisposeControlLater(control As System.Windows.Forms.Control)
        If Not control Is Nothing Then
            SyncLock (m_controlsToDispose)
                m_controlsToDispose.Remove(control)
                m_controlsToDispose.Add(control)
            End SyncLock
            Me.Invoke(New MethodInvoker(AddressOf DisposeControls), Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Reads the count under the same lock the enqueue and dispose paths use, so the answer
    ''' reflects a consistent queue.
    ''' </summary>
    Public Function HasControlsToDispose() As Boolean
        SyncLock (m_controlsToDispose)
            Return m_controlsToDispose.Count > 0
        End SyncLock
    End Function

    ''' <summary>
    ''' Takes a snapshot of the queue and clears it under the lock, then disposes outside the lock,
    ''' so controls queued during disposal wait for the next pass. On Error Resume Next lets one
    ''' failing control not stop the rest; already disposed controls are skipped. BW2Form instances
    ''' are closed so their closing logic runs, other controls are hidden, and every live one is
    ''' then disposed.
    ''' </summary>
    <DebuggerHidden()>
    Public Sub DisposeControls()
        On Error Resume Next
        Dim controls() As System.Windows.Forms.Control = {}
        SyncLock (m_controlsToDispose)
            ' ToArray with an element type returns a typed array that can be cast directly to
            ' Control().
            controls = CType(m_controlsToDispose.ToArray(GetType(System.Windows.Forms.Control)), System.Windows.Forms.Control())
            m_controlsToDispose.Clear()
        End SyncLock

        For Each control As System.Windows.Forms.Control In controls
            If Not control.IsDisposed Then
                If TypeOf control Is BW2Form Then
                    CType(control, BW2Form).Close()
                Else
                    control.Hide()
                End If
                control.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' In interactive mode the first open form that is neither disposed nor disposing becomes the
    ''' marshaling target. If that form needs invoking, the delegate runs synchronously on its UI
    ''' thread; otherwise, including in non-interactive mode, it runs on the calling thread via
    ''' DynamicInvoke. On Error Resume Next means any failure is swallowed and Nothing is returned.
    ''' </summary>
    Public Function Invoke(func As [Delegate], Optional args() As Object = Nothing) As Object
        On Error Resume Next
        Dim controlForm As Form = Nothing
        If Interactive Then
            For Each form As Form In System.Windows.Forms.Application.OpenForms
                If form.IsDisposed OrElse form.Disposing Then
                    Continue For
                End If

                controlForm = form

                Exit For
            Next
        End If

        If Not controlForm Is Nothing AndAlso controlForm.InvokeRequired Then
            Return controlForm.Invoke(func, args)
        Else
            Return func.DynamicInvoke(args)
        End If

    End Function

#End Region

#Region " Complete DoEvents "

    ''' <summary>
    ''' Re-entrance flag for DoEvents: 1 while a message pump is running, 0 otherwise, read and
    ''' written with volatile semantics so other threads see the current value.
    ''' </summary>
    Private isDoEventsEntry As Byte = 0

    ''' <summary>
    ''' Pumps pending window messages. With locked True on an interactive session it shows a
    ''' zero-size, borderless, minimised modal form and pumps from that form's Shown handler.
    ''' Because ShowDialog disables the thread's other windows, user input to them is blocked during
    ''' that pump. The unlocked path skips pumping when a pump is already running.
    ''' </summary>
    Public Sub DoEvents(Optional locked As Boolean = False)

        If locked AndAlso System.Environment.UserInteractive Then
            Dim form As New Form() With {.FormBorderStyle = FormBorderStyle.None, .ShowInTaskbar = False, .WindowState = FormWindowState.Minimized}
            AddHandler form.Load, Sub()
                                      form.Size = New Size(0, 0)
                                  End Sub
            AddHandler form.Shown, Sub()
                                       ' This call uses the unlocked path, so it still respects
                                       ' the re-entrance flag.
                                       Me.DoEvents()
                                       form.Close()
                                   End Sub
            Try
                form.ShowDialog()
            Finally
                form.Dispose()
            End Try
        ElseIf Thread.VolatileRead(isDoEventsEntry) = 0 Then
            Thread.VolatileWrite(isDoEventsEntry, CByte(1))
            Try
                System.Windows.Forms.Application.DoEvents()
            Catch ex As Exception
                ' Exceptions from message handlers are traced only when a portal exists; before
                ' login they are dropped.
                If Not Me.Portal Is Nothing Then
                    Me.Portal.Trace.BW2Trace(ex, Me)
                End If
            Finally
                ' Reset in Finally so an exception cannot leave the flag at 1 and block every
                ' later DoEvents.
                Thread.VolatileWrite(isDoEventsEntry, CByte(0))
            End Try
        End If
    End Sub

#End Region

#Region " Properties "

    <DebuggerStepThrough()> Friend Function Portals() As Portals
        Return m_Portals
    End Function

    <DebuggerStepThrough()> Public Function BusinessItems() As BusinessItems
        Return m_BusinessItems
    End Function

    ''' <summary>
    ''' Item IDs of the two registry business objects; RaiseCacheChanged looks them up again on
    ''' every call.
    ''' </summary>
    Private m_regEntID As Long = 0
    Private m_regUserEntID As Long = 0

    ''' <summary>
    ''' These initial values are overwritten by the constructor.
    ''' </summary>
    Private m_startupPath As String = System.Windows.Forms.Application.StartupPath
    Private m_startupDllPath As String = System.Windows.Forms.Application.StartupPath
    ''' <summary>
    ''' Silencing counter: while it is nonzero, Hourglass does not switch to the wait cursor.
    ''' </summary>
    Private m_NoHourglass As Integer = 0


    ''' <summary>
    ''' While the start item is Nothing or still a LoginItem, it may be replaced freely, and the new
    ''' value also becomes BW2Exception.Translator. After a non-login item is set, it can only be
    ''' cleared with Nothing or re-assigned the same instance. A different instance raises
    ''' BW2SecurityException, e.g. replacing a logged-in start item with a second one fails.
    ''' </summary>
    Public Property StartItem As BusinessItem
        <DebuggerStepThrough()>
        Get
            Return m_StartItem
        End Get
        Set
            If m_StartItem Is Nothing OrElse TypeOf m_StartItem Is LoginItem Then
                m_StartItem = Value
                ' The translator follows the start item even when the assigned value is Nothing.
                BW2Exception.Translator = m_StartItem
            Else
                If Value Is Nothing Then
                    m_StartItem = Nothing
                Else
                    If Not m_StartItem Is Value Then Throw New BW2SecurityException("Startitem already set")
                End If
            End If
        End Set
    End Property

    Public ReadOnly Property Portal As Portal
        <DebuggerStepThrough()>
        Get
            Return m_portal
        End Get
    End Property

    Public ReadOnly Property TelephoneHandler As ITelephoneHandler
        <DebuggerStepThrough()>
        Get
            Return m_TelephoneHandler
        End Get
    End Property

    Public ReadOnly Property TrafficUpdater As TrafficUpdater
        <DebuggerStepThrough()>
        Get
            Return m_TrafficUpdater
        End Get
    End Property

    Public ReadOnly Property FileManager As FileManager
        <DebuggerStepThrough()>
        Get
            Return m_FileManager
        End Get
    End Property

    Public ReadOnly Property CurrentStyle As Forms.Style
        <DebuggerStepThrough()>
        Get
            Return m_CurrentStyle
        End Get
    End Property


    Public ReadOnly Property GlobalObjects() As ApplicationGlobalObjects
        <DebuggerStepThrough()>
        Get
            Return m_GlobalObjects
        End Get
    End Property

    Public ReadOnly Property StartupPath As String
        <DebuggerStepThrough()>
        Get
            Return m_startupPath
        End Get
    End Property

    Public ReadOnly Property Environment As Specialized.NameValueCollection
        Get
            Return m_env
        End Get
    End Property


    Public ReadOnly Property StartupDllPath As String
        <DebuggerStepThrough()>
        Get
            Return m_startupDllPath
        End Get
    End Property

    Public ReadOnly Property DataPath As String
        <DebuggerStepThrough()>
        Get
            Return m_DataPath
        End Get
    End Property

    ''' <summary>
    ''' With no open business items (or no collection yet) the mode can be set to either value. Once
    ''' items are open, only assigning the current value is accepted; a real change throws
    ''' ArgumentException.
    ''' </summary>
    Public Property Interactive As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_interactive
        End Get
        Set
            If BusinessItems() Is Nothing OrElse BusinessItems().Count = 0 Then
                m_interactive = Value
            Else
                If Value <> m_interactive Then
                    Throw New ArgumentException("Interactive Mode can only be changed if no Items are open.")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Uses the same form selection as Invoke and returns True only in interactive mode when a live
    ''' form exists and the calling thread owns it.
    ''' </summary>
    <Obsolete()>
    Public ReadOnly Property OnWinFormsUIThread As Boolean
        Get
            Dim controlForm As Form = Nothing
            If Me.Interactive Then
                For Each form As Form In System.Windows.Forms.Application.OpenForms
                    If form.IsDisposed OrElse form.Disposing Then
                        Continue For
                    End If

                    controlForm = form

                    Exit For
                Next
            End If

            Return controlForm IsNot Nothing AndAlso Not controlForm.InvokeRequired
        End Get
    End Property

    Public ReadOnly Property AuthenticationType As String
        Get
            Return m_AuthenticationType
        End Get
    End Property


    ''' <summary>
    ''' With no items open, a change requires interactive mode and is copied to BW2Exception.Debug;
    ''' in non-interactive mode even re-assigning the current value throws. With items open, only
    ''' assigning the current value is accepted.
    ''' </summary>
    Public Property Debug As Boolean
        <DebuggerStepThrough()>
        Get
            Return m_debug
        End Get
        Set
            If BusinessItems.Count = 0 Then
                If Interactive Then
                    m_debug = Value
                    BW2Exception.Debug = m_debug
                Else
                    Throw New ArgumentException("Debug Mode can only be changed if no Items are open and Interactive mode is set.")
                End If
            Else
                If Value <> m_debug Then
                    Throw New ArgumentException("Debug Mode can only be changed if no Items are open and Interactive mode is set.")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' True only after a successful login, while the portal is set and its m_SendID is nonzero; a
    ''' failed login resets m_SendID to 0.
    ''' </summary>
    Public ReadOnly Property Running As Boolean
        <DebuggerStepThrough()>
        Get
            Return Not m_portal Is Nothing AndAlso m_portal.m_SendID <> 0
        End Get
    End Property

    Public ReadOnly Property States As States
        <DebuggerStepThrough()>
        Get
            Return m_States
        End Get
    End Property


    ''' <summary>
    ''' The table itself is shared by reference, so every caller sees and changes the same entries.
    ''' </summary>
    Public ReadOnly Property SharedHashTable As Hashtable
        <DebuggerStepThrough()>
        Get
            Return m_SharedHashTable
        End Get
    End Property


    Public ReadOnly Property Credentials As Credentials
        <DebuggerStepThrough()>
        Get
            Return m_Credentials
        End Get
    End Property

    ''' <summary>
    ''' Any integer is stored as given; no range is enforced here.
    ''' </summary>
    Public Property ConnectionTimeout As Integer
        Get
            Return m_ConnectionTimeout
        End Get
        Set(value As Integer)
            m_ConnectionTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' When the splash form implements IProgressBarProvider and is visible, progress output goes to
    ''' it before the start item.
    ''' </summary>
    Public WriteOnly Property Splash As Form
        Set
            m_Splash = Value
        End Set
    End Property

    Public ReadOnly Property Controls As Forms.Controls
        <DebuggerStepThrough()>
        Get
            Return m_Controls
        End Get
    End Property

#End Region

#Region " Raise Events "

    ''' <summary>
    ''' Raised by RaiseItemSave; the item-ID events below are raised from server notifications and
    ''' lock changes.
    ''' </summary>
    Public Event ItemSave(Item As BusinessItem)

    Public Event ItemDelete(ItemID As Long, boi As BusinessObjectInfo)
    Public Event ItemLocked(ItemID As Long, boi As BusinessObjectInfo)
    Public Event ItemUnlocked(ItemID As Long, boi As BusinessObjectInfo)

    Public Event ItemCreated(ItemID As Long, boi As BusinessObjectInfo)
    Public Event ItemUpdated(ItemID As Long, boi As BusinessObjectInfo)

    Public Event ItemEventCreated(e As ItemEventArgs)
    Public Event ItemEventUpdated(e As ItemEventArgs)
    Public Event ItemEventDeleted(e As ItemEventArgs)

    Public Event CacheChanged(ItemID As Long, boi As BusinessObjectInfo, Delete As Boolean)
    Public Event CacheUpdateComplete()
    Public Event Logoff()

    ''' <summary>
    ''' In VB, a handler that throws stops the remaining handlers; the exception is swallowed so the
    ''' save path never fails because of a subscriber.
    ''' </summary>
    Friend Sub RaiseItemSave(Item As BusinessItem)
        Try
            RaiseEvent ItemSave(Item)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing for item ID 0 or for a business object ID unknown to the loaded
    ''' configuration, so events for unconfigured objects are dropped. It needs a logged-in Portal.
    ''' </summary>
    Private Function GetBusinessInfoForEvent(serverEvent As ServerEvent) As BusinessObjectInfo
        If serverEvent.ServerEvent_Item_ID = 0 Then Return Nothing
        If Not Me.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(serverEvent.ServerEvent_Item_BOID) Then Return Nothing

        Return Me.Portal.ConfigurationInfo.BusinessObjectInfos(serverEvent.ServerEvent_Item_BOID)
    End Function

    ''' <summary>
    ''' Raises the ID-based event and then the ItemEventArgs event, each in its own Try so a
    ''' throwing subscriber to one does not suppress the other. It then runs the registry and filter
    ''' cache side effects tied to fixed business-object GUIDs.
    ''' </summary>
    Friend Sub RaiseItemDeleted(serverEvent As ServerEvent)
        Dim boi = GetBusinessInfoForEvent(serverEvent)
        If boi IsNot Nothing Then
            Try
                RaiseEvent ItemDelete(serverEvent.ServerEvent_Item_ID, boi)
            Catch ex As Exception
            End Try

            Try
                RaiseEvent ItemEventDeleted(New ItemEventArgs(serverEvent))
            Catch ex As Exception
            End Try

            Try
                ' These are the same two GUIDs that RaiseCacheChanged resolves into registry IDs.
                ' Passing "" clears the portal's registry cache and also re-reads the logging
                ' flag.
                If boi.GUID = "e4d0ec4a-a166-4b54-94c8-e66de76da9cf" OrElse boi.GUID = "02882bf2-23fd-4e01-9fc0-9371c9f81b7e" Then
                    CallOnRegistryEntryChanged("")
                End If
            Catch ex As Exception
            End Try

            ' Changes to items of this business object drop the "tbw2Filters" entry from
            ' GlobalObjects; the same check appears in the created, updated and cache-changed
            ' paths.
            If boi.GUID = "c61b677d-29bd-4f83-8f0b-163d350a1072" Then
                Me.GlobalObjects.Remove("tbw2Filters")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirrors RaiseItemDeleted without the registry reset: both events are isolated from each
    ''' other, followed by the filter cache removal.
    ''' </summary>
    Friend Sub RaiseItemCreated(serverEvent As ServerEvent)
        Dim boi = GetBusinessInfoForEvent(serverEvent)
        If boi IsNot Nothing Then
            Try
                RaiseEvent ItemCreated(serverEvent.ServerEvent_Item_ID, boi)
            Catch ex As Exception
            End Try

            Try
                RaiseEvent ItemEventCreated(New ItemEventArgs(serverEvent))
            Catch ex As Exception
            End Try

            If boi.GUID = "c61b677d-29bd-4f83-8f0b-163d350a1072" Then
                Me.GlobalObjects.Remove("tbw2Filters")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as RaiseItemCreated, raising the update events.
    ''' </summary>
    Friend Sub RaiseItemUpdated(serverEvent As ServerEvent)
        Dim boi = GetBusinessInfoForEvent(serverEvent)
        If boi IsNot Nothing Then
            Try
                RaiseEvent ItemUpdated(serverEvent.ServerEvent_Item_ID, boi)
            Catch ex As Exception
            End Try

            Try
                RaiseEvent ItemEventUpdated(New ItemEventArgs(serverEvent))
            Catch ex As Exception
            End Try

            If boi.GUID = "c61b677d-29bd-4f83-8f0b-163d350a1072" Then
                Me.GlobalObjects.Remove("tbw2Filters")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves both registry business-object IDs from their GUIDs on each call. For non-delete
    ''' changes it checks whether the changed item is a registry entry or a user registry entry and
    ''' clears the registry cache. Failures in that part are swallowed. CacheChanged is raised
    ''' afterwards only when the BOID is configured.
    ''' </summary>
    Friend Sub RaiseCacheChanged(ID As Long, BOID As Long, Optional Delete As Boolean = False)
        m_regEntID = Me.Portal.GetItemIDbyGUID("02882bf2-23fd-4e01-9fc0-9371c9f81b7e")
        m_regUserEntID = Me.Portal.GetItemIDbyGUID("e4d0ec4a-a166-4b54-94c8-e66de76da9cf")

        Try
            If Not Delete Then
                ' When the registry entry ID cannot be resolved, 0 is replaced by -1 so a BOID of
                ' 0 is not treated as a registry item. The user ID is only adjusted inside this
                ' branch.
                If m_regEntID = 0 Then
                    If m_regEntID = 0 Then m_regEntID = -1
                    If m_regUserEntID = 0 Then m_regUserEntID = -1
                End If
                If BOID = m_regEntID Then
                    Dim guid As String = Me.Portal.Cache.GetItemGuid(ID)
                    CallOnRegistryEntryChanged(guid)
                ElseIf BOID = m_regUserEntID Then
                    ' The user registry entry counts when its user is unset ("" or "0") or is the
                    ' logged-in user, e.g. text "42" with User.ID 42. Non-numeric text makes CLng
                    ' throw, which the surrounding Catch absorbs.
                    Dim uTemp As String = Me.Portal.Cache.GetItemText(ID, "[{UserRegistryEntry_User_ID}]")
                    If uTemp = "" OrElse uTemp = "0" OrElse CLng(uTemp) = Me.Portal.User.ID Then
                        Dim regEntID As String = Me.Portal.Cache.GetItemText(ID, "[{UserRegistryEntry_RegistryEntry_ID}]")
                        ' The variable is reused: it first holds the linked registry entry ID as
                        ' text, then that entry's GUID.
                        regEntID = Me.Portal.Cache.GetItemGuid(CLng(regEntID))
                        CallOnRegistryEntryChanged(regEntID)
                    End If
                End If
            End If
        Catch
        End Try

        Dim boi As BusinessObjectInfo = Nothing
        If Me.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(BOID) Then
            boi = Me.Portal.ConfigurationInfo.BusinessObjectInfos(BOID)
            Try
                If boi.GUID = "c61b677d-29bd-4f83-8f0b-163d350a1072" Then
                    Me.GlobalObjects.Remove("tbw2Filters")
                End If
            Catch
            End Try
            Try
                RaiseEvent CacheChanged(ID, boi, Delete)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Always clears the whole portal registry cache. When guid is empty or equals the one fixed
    ''' entry GUID checked here, that entry is read again and converted into Portal.LogGetTables. An
    ''' empty entry value leaves the flag unchanged.
    ''' </summary>
    Private Sub CallOnRegistryEntryChanged(guid As String)
        Me.Portal.m_htRegCache.Clear()
        If guid = "" OrElse guid = "f70f1086-ee32-4fc9-92e2-83f2d4097ffd" Then
            Dim s As String = Me.Portal.RegistryEntry("f70f1086-ee32-4fc9-92e2-83f2d4097ffd")
            If s <> "" Then
                Portal.LogGetTables = TextConverter.ToBoolean(s, False)
            End If
        End If
    End Sub

    Friend Sub RaiseCacheUpdateComplete()
        Try
            RaiseEvent CacheUpdateComplete()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' ID 0 is not reported, so subscribers only see real items.
    ''' </summary>
    Friend Sub RaiseItemLocked(id As Long, boi As BusinessObjectInfo)
        If id <> 0 Then
            Try
                RaiseEvent ItemLocked(id, boi)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Friend Sub RaiseItemUnlocked(id As Long, boi As BusinessObjectInfo)
        If id <> 0 Then
            Try
                RaiseEvent ItemUnlocked(id, boi)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Assigns the field directly and so bypasses the StartItem setter's checks and translator
    ''' update. The cloned "Locked" bitmap is this object's own copy, which Logout disposes; if
    ''' loading fails, the image stays unset.
    ''' </summary>
    Public Sub InitializedStartItem(startitem As BusinessItem)
        Me.m_StartItem = startitem
        Try
            Controls.m_PicLocked = CType(portal.Images.GetImage("Locked").Clone, Bitmap)
        Catch
        End Try
    End Sub

#End Region

#Region " Starting item/ndocument and Creating Child Items of Start Item "

    ''' <summary>
    ''' These open and create helpers all forward to the start item, so they need a completed
    ''' CreatePortal; before login m_StartItem is Nothing.
    ''' </summary>
    Public Function OpenTypedItem(Of T As BusinessItem)(ID As Long, Optional OpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal,
                         Optional boi As BusinessObjectInfo = Nothing) As T
        Return m_StartItem.OpenTypedItem(Of T)(ID, OpenStyle, boi)
    End Function

    Public Function OpenItem(ID As Long, Optional OpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal, Optional boi As BusinessObjectInfo = Nothing) As BusinessItem
        Return m_StartItem.OpenItem(ID, OpenStyle, boi)
    End Function

    Public Function OpenItem(itemGuid As String, Optional OpenStyle As BusinessItem.OpenStyle = BusinessItem.OpenStyle.Normal) As BusinessItem
        Return m_StartItem.OpenItem(itemGuid, OpenStyle)
    End Function

    Public Function CreateItem(BOGUID As String, Optional SuppressSubrequests As Boolean = False) As BusinessItem
        Return m_StartItem.CreateItem(BOGUID, SuppressSubrequests)
    End Function

    Public Function CreateTypedItem(Of T As BusinessItem)(BOGUID As String, Optional SuppressSubrequests As Boolean = False) As T
        Return m_StartItem.CreateTypedItem(Of T)(BOGUID, SuppressSubrequests)
    End Function


#End Region

#Region " Close "

    ''' <summary>
    ''' Logout with every exception swallowed, so closing never throws.
    ''' </summary>
    Public Sub Close()
        Try
            Logout()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Overload without failover connect string or certificate.
    ''' </summary>
    Public Function Login(Portal As String, UserName As String, Password As String) As String
        Return Login(Portal, UserName, Password, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Uses the same portal checks and creation as Login. It skips the password, the
    ''' Windows-integrated rewrite and the storing of connection settings.
    ''' </summary>
    Public Function LoginWithPasskeys(Portal As String, UserName As String, FailOverConnectString As String) As String
        CheckPortal(Portal)
        Dim p = CreatePortal(Portal, UserName, Nothing, FailOverConnectString)

        Dim loginResult = p.LoginWithPasskey(UserName.ToLower(CultureInfo.InvariantCulture))
        Return InitializeLogin(p, loginResult)
    End Function

    ''' <summary>
    ''' An empty password triggers Windows-integrated login. An empty user name is replaced by the
    ''' domain user GUID from LDAP and fails outside a domain. A user name equal to the Windows
    ''' account is rewritten only when a GUID is found, e.g. GUID "g" in domain "CORP" becomes
    ''' "WindowsIntegratedSecurity:g:CORP". A caller cannot pass the prefixed form directly; only
    ''' this method builds it.
    ''' </summary>
    Public Function Login(Portal As String, UserName As String, Password As String, FailOverConnectString As String, certificateSubject As String) As String
        CheckPortal(Portal)

        If UserName.StartsWith("windowsintegratedsecurity:", StringComparison.InvariantCultureIgnoreCase) Then
            Throw New BW2SecurityException("Illegal user name or password")
        End If

        If Password = "" Then
            If UserName = "" Then
                UserName = LDAP.GetUserGuid()
                If UserName = "" Then
                    Throw New BW2Global.BW2SecurityException("Not in Windows Domain. Please log in with username/password.")
                End If
                UserName = "WindowsIntegratedSecurity:" & UserName & ":" & System.Environment.UserDomainName
            ElseIf String.Equals(UserName, System.Environment.UserName, StringComparison.InvariantCultureIgnoreCase) Then
                Dim guid = LDAP.GetUserGuid()
                If guid <> "" Then
                    UserName = "WindowsIntegratedSecurity:" & guid & ":" & System.Environment.UserDomainName
                End If
            End If
        End If

        Dim p = CreatePortal(Portal, UserName, Nothing, FailOverConnectString)

        If Not String.IsNullOrEmpty(certificateSubject) Then
            ' A non-empty certificate subject marks the authentication type before the portal
            ' login runs; the field is not reset on failure.
            Me.m_AuthenticationType = "Certificates"
        End If
        Dim loginResult = p.Login(UserName.ToLower(CultureInfo.InvariantCulture), Password, certificateSubject)


        ' The container-provided connection settings receive the user name in its original case
        ' and the password, before InitializeLogin inspects loginResult.
        Dim cpcs = ContainerFactory.GetItem(Of CPortalConnectionSettings)(Nothing)


        cpcs.UserName = UserName
        cpcs.Password = Password

        Return InitializeLogin(p, loginResult)
    End Function

    ''' <summary>
    ''' Makes the new portal current and installs a fresh LoginItem as start item, bypassing the
    ''' StartItem setter. It also registers a factory that returns this exact portal for later
    ''' container lookups. The user name is stored lower-cased; both callers pass Nothing as
    ''' password.
    ''' </summary>
    Private Function CreatePortal(Portal As String, UserName As String, Password As String, FailOverConnectString As String) As Portal
        Dim p As Portal = New Portal(Me, m_Portals.Item(Portal), FailOverConnectString)
        p.m_User.m_Name = UserName.ToLower(CultureInfo.InvariantCulture)
        p.m_User.m_Password = Password
        m_portal = p
        m_StartItem = New LoginItem(Me)
        m_StartItem.m_Portal = p


        ContainerFactory.RegisterInstance(Of Portal)(Function(x) p)
        Return p
    End Function



    ''' <summary>
    ''' Only one login per Application: m_portal must be Nothing, which only a failed
    ''' InitializeLogin or Logout restores. The portal name must also exist in the loaded
    ''' configuration.
    ''' </summary>
    Private Sub CheckPortal(Portal As String)
        If Not m_portal Is Nothing Then
            Throw New BW2Exception("Already logged in.")
        End If

        If Not m_Portals.Exists(Portal) Then
            Throw New BW2Exception("Portal " & Portal & " not found in configuration file portals.xml")
        End If
    End Sub

    ''' <summary>
    ''' An empty result means success. The portal's Edit temp folder is then deleted (errors
    ''' ignored), the file manager initialised, the telephone handler started in the background and
    ''' progress text shown. Any other result clears m_portal and zeroes m_SendID so Running is
    ''' False, and the message is returned to the caller.
    ''' </summary>
    Public Function InitializeLogin(p As Portal, loginResult As String) As String
        If loginResult = "" Then
            Try
                If Directory.Exists(p.TempPath & "Edit") Then
                    System.IO.Directory.Delete(p.TempPath & "Edit", True)
                End If
            Catch
            End Try

            m_FileManager.Initialize()
            InitializeTelephoneHandler()
            m_StartItem.SetProgress("Initializing...")
            Return ""
        Else
            m_portal = Nothing
            p.m_SendID = 0
        End If

        Return loginResult
    End Function

    ''' <summary>
    ''' Disposes the handler when it implements IDisposable and clears the field so a new one can be
    ''' created.
    ''' </summary>
    Friend Sub UnregisterTelephoneHandler()
        If m_TelephoneHandler IsNot Nothing Then
            If TypeOf m_TelephoneHandler Is IDisposable Then CType(m_TelephoneHandler, IDisposable).Dispose()
            m_TelephoneHandler = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shared across instances and set before login; Activator.CreateInstance needs the registered
    ''' type to have a public parameterless constructor.
    ''' </summary>
    Private Shared TelephoneHandlerType As Type = Nothing
    Public Shared Sub RegisterTelephoneHandlerType(Of TTelephoneHandler As {ITelephoneHandler})()
        TelephoneHandlerType = GetType(TTelephoneHandler)
    End Sub

    ''' <summary>
    ''' Fire-and-forget: because the outer delegate is an Async Sub, this method returns at once and
    ''' TelephoneHandler stays Nothing until creation finishes. Creation runs on the thread pool. A
    ''' handler is only assigned if it is created within 30 seconds, and creation errors are logged.
    ''' </summary>
    Friend Sub InitializeTelephoneHandler()
        If m_TelephoneHandler IsNot Nothing Then
            UnregisterTelephoneHandler()
        End If

        Task.Factory.StartNew(Async Sub()
                                  Dim handler As ITelephoneHandler = Nothing
                                  Dim createTask As Task = Task.Run(Sub()
                                                                        Try
                                                                            If TelephoneHandlerType IsNot Nothing Then
                                                                                Dim instance As Object = Activator.CreateInstance(TelephoneHandlerType)
                                                                                handler = CType(instance, ITelephoneHandler)
                                                                            End If
                                                                        Catch ex As Exception
                                                                            ts.Error1(ex, String.Format("Failed to create telephone handler for type [{0}]", TelephoneHandlerType.FullName))
                                                                        End Try
                                                                    End Sub)
                                  ' WhenAny returns whichever task finished first; if the
                                  ' 30-second delay wins, a handler created later is never
                                  ' assigned.
                                  If Await Task.WhenAny(createTask, Task.Delay(TimeSpan.FromSeconds(30))) Is createTask Then
                                      m_TelephoneHandler = handler
                                  End If
                              End Sub)
    End Sub

    ''' <summary>
    ''' Logoff is raised first, while the portal is still set. Only a portal with m_SendID &gt; 0
    ''' saves its configuration and cache, traces, runs BeforeLogout, sends the logout message
    ''' (failures ignored so the local logout still proceeds) and is disposed. The telephone
    ''' handler, m_portal and the license checker instance are cleared on every path, including when
    ''' nobody was logged in.
    ''' </summary>
    Public Sub Logout()

        Dim p As Portal = m_portal

        Try
            RaiseEvent Logoff()
        Catch
        End Try

        If Not p Is Nothing Then
            If p.m_SendID > 0 Then
                ' Saving happens before p.Dispose so the configuration and cache are written while
                ' the portal is still usable.
                p.ConfigurationInfo.BusinessObjectGroupInfos.Save()
                p.ConfigurationInfo.BusinessObjectInfos.Save()
                p.ConfigurationInfo.BusinessSolutionInfos.Save()

                p.m_Cache.SaveFile()

                p.Trace.Log("Logging out", Me)

                p.BeforeLogout()

                Dim lmsg As LogoutMessage = New LogoutMessage(p)
                Try
                    lmsg.Request()
                Catch
                End Try
                p.Logout()

                p.Dispose()

                If Controls.m_PicLocked IsNot Nothing Then
                    Controls.m_PicLocked.Dispose()
                    Controls.m_PicLocked = Nothing
                End If

            End If
        End If
        Try
            UnregisterTelephoneHandler()
        Catch
        End Try

        m_portal = Nothing
        ClientLicenseChecker.DisposeInstance()
    End Sub


    ''' <summary>
    ''' Needs a logged-in portal; before login Portal is Nothing.
    ''' </summary>
    Public Function CreateDBScript() As DBScript
        Return Portal.CreateDBScript()
    End Function
#End Region

#Region " HotKey "

    ''' <summary>
    ''' Builds a HotKey from the key and modifiers and looks for a matching "Create" hotkey. Only
    ''' global hotkeys act: they create an item of the configured business object under the active
    ''' container's item, or through the start item when none is active or it is closed. The new
    ''' item is shown and True marks the key as handled; every other case returns False.
    ''' </summary>
    Friend Function CheckHotKey(k As System.Windows.Forms.Keys, CtrlPressed As Boolean, ShiftPressed As Boolean, AltPressed As Boolean) As Boolean
        Dim h As HotKey = New HotKey(k, CtrlPressed, ShiftPressed, AltPressed)
        Dim HotKeyID As Long = portal.HotKeyCache.GetMatchingHotKeyID(h, "Create")
        If HotKeyID <> 0 AndAlso CBool(portal.HotKeyCache.GetHotKeyProperty(HotKeyID, "HotKey_IsGlobal")) Then
            Dim actItem As BusinessItem = FormHost.ActiveContainer?.BusinessItem()
            Dim bi As BusinessItem
            Dim Guid As String = portal.HotKeyCache.GetHotKeyProperty(HotKeyID, "HotKey_BusinessObject_Guid")
            If actItem Is Nothing OrElse actItem.IsClosed Then
                bi = Me.CreateItem(Guid)
            Else
                bi = actItem.CreateItem(Guid)
            End If
            bi.Show()
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Sound"
    ''' <summary>
    ''' Wrapper for the native sound call; one instance serves all PlaySoundFile calls.
    ''' </summary>
    Private m_SoundTools As New SoundTools
    Private m_env As New Specialized.NameValueCollection()

    ''' <summary>
    ''' Plays only when the registry entry is set to a true value. CBool accepts "True" or numeric
    ''' text such as "1"; "False" or "0" stays silent, an empty entry skips playback, and other text
    ''' throws.
    ''' </summary>
    Public Sub PlaySoundFile(filename As String)
        Dim s As String = portal.RegistryEntry("34ecefba-c336-4219-bce4-933aeddee0d2")
        If s <> "" AndAlso CBool(s) Then
            m_SoundTools.PlaySoundFile(filename)
        End If
    End Sub

    ''' <summary>
    ''' Declares winmm's PlaySound with Auto charset, so the string is marshalled as Unicode on
    ''' current Windows.
    ''' </summary>
    Private Class SoundTools

        Declare Auto Function PlaySound Lib "winmm.dll" ( _
            ByVal name As String, ByVal hmod As Integer, ByVal _
            flags As Integer) As Integer

        Public Const SND_SYNC As Integer = &H0
        Public Const SND_ASYNC As Integer = &H1
        Public Const SND_FILENAME As Integer = &H20000
        Public Const SND_RESOURCE As Integer = &H40004

        Public Sub PlaySoundFile(filename As String)
            ' SND_ASYNC returns before playback finishes and SND_FILENAME makes name a file path;
            ' the return value is ignored.
            Dim rslt As Integer = PlaySound(filename, 0, SND_ASYNC Or SND_FILENAME)

        End Sub
    End Class
#End Region

#Region " Hourglass "

    ''' <summary>
    ''' Selects the InvokeBox path: MessageBox shows modally and returns a button, InfoBox shows
    ''' modeless and returns at once.
    ''' </summary>
    Private Enum BoxStyle
        MessageBox = 0
        InfoBox = 1
    End Enum

    ''' <summary>
    ''' Number of hourglass requests
    ''' </summary>
    Public Property NoHourglass As Integer
        Get
            Return m_NoHourglass
        End Get
        Set(value As Integer)
            ' The setter moves the counter at most one step per assignment, e.g. from 0, assigning
            ' 5 leaves it at 1, and from 3, assigning 0 leaves it at 2.
            If value > m_NoHourglass Then
                NoHourglassInc()
            ElseIf value < m_NoHourglass Then
                NoHourglassDec()
            End If
        End Set
    End Property

    ''' <summary>
    '''  Increase number of hourglass requests
    ''' </summary>
    Public Sub NoHourglassInc()
        ' Does nothing outside interactive mode. The wait cursor is restored only when the
        ' increment brings the counter back to 0 (from -1) while hourglass requests are
        ' outstanding.
        If Not Interactive Then Return
        SyncLock Me
            m_NoHourglass += 1
            If m_NoHourglass = 0 AndAlso m_HourglassCount > 0 Then
                Cursor.Current = Cursors.WaitCursor
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Decrease number of hourglass requests
    ''' </summary>
    Public Sub NoHourglassDec()
        ' When decrementing brings the counter to 0 while hourglass requests are outstanding, the
        ' wait cursor is shown again. SyncLock Me shares its lock with any other code that locks
        ' on this Application.
        If Not Interactive Then Return
        SyncLock Me
            m_NoHourglass -= 1
            If m_NoHourglass = 0 AndAlso m_HourglassCount > 0 Then
                Cursor.Current = Cursors.WaitCursor
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Increase hourglass requests. Display hourglass cursor if not silenced
    ''' </summary>
    ''' <remarks>Increase hourglass requests
    ''' Critical section: remember to end hourglass</remarks>
    Public Sub Hourglass()
        ' Each call must be paired with EndHourglass. The wait cursor is set only when no
        ' silencing is active.
        If Not Interactive Then Return
        SyncLock Me
            m_HourglassCount += 1
            If m_HourglassCount > 0 AndAlso m_NoHourglass = 0 Then Cursor.Current = Cursors.WaitCursor
        End SyncLock
    End Sub

    ''' <summary>
    ''' Decrease hourglass requests. Possibly display default cursor
    ''' </summary>
    Public Sub EndHourglass()
        If Not Interactive Then Return
        SyncLock Me
            m_HourglassCount -= 1
            ' The count is clamped at 0, so an extra EndHourglass cannot go negative: 0 becomes
            ' -1, is reset to 0, and the default cursor shows.
            If m_HourglassCount < 0 Then m_HourglassCount = 0
            If m_HourglassCount <= 0 Then Cursor.Current = Cursors.Default
        End SyncLock
    End Sub
#End Region

#Region " Status Bar defaulting to startup form status bar "

    ''' <summary>
    ''' A splash that implements IProgressBarProvider wins over the start item. Unlike the
    ''' properties below, this one does not check visibility.
    ''' </summary>
    Public ReadOnly Property ProgressBarProvider As IProgressBarProvider
        Get
            If (Not m_Splash Is Nothing) AndAlso (TypeOf m_Splash Is IProgressBarProvider) Then
                Return CType(m_Splash, IProgressBarProvider)
            ElseIf (Not m_StartItem Is Nothing) AndAlso (TypeOf m_StartItem Is IProgressBarProvider) Then
                Return m_StartItem
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only a visible provider is used. With none, the getter's Nothing becomes False and the
    ''' setter does nothing.
    ''' </summary>
    Public Property StatusProgressVisible As Boolean
        Get
            If (Not m_splash Is Nothing) AndAlso (TypeOf m_Splash Is IProgressBarProvider) AndAlso (m_Splash.Visible) Then
                Return CType(m_Splash, IProgressBarProvider).ProgressBarVisible
            ElseIf (Not m_StartItem Is Nothing) AndAlso (TypeOf m_StartItem Is IProgressBarProvider) AndAlso (m_StartItem.Visible) Then
                Return CType(m_StartItem, IProgressBarProvider).ProgressBarVisible
            Else
                Return Nothing
            End If
        End Get
        Set(value As Boolean)
            If (Not m_Splash Is Nothing) AndAlso (TypeOf m_Splash Is IProgressBarProvider) AndAlso (m_Splash.Visible) Then
                CType(m_Splash, IProgressBarProvider).ProgressBarVisible = value
            ElseIf (Not m_StartItem Is Nothing) AndAlso (TypeOf m_StartItem Is IProgressBarProvider) AndAlso (m_StartItem.Visible) Then
                CType(m_StartItem, IProgressBarProvider).ProgressBarVisible = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' In interactive mode the setter pumps messages after updating, so the new text paints during
    ''' long work. With no visible provider, the getter returns Nothing and the value is discarded.
    ''' </summary>
    Public Property StatusProgressText As String
        Get
            If (Not m_splash Is Nothing) AndAlso (TypeOf m_Splash Is IProgressBarProvider) AndAlso (m_Splash.Visible) Then
                Return CType(m_Splash, IProgressBarProvider).ProgressBarText
            ElseIf (Not m_StartItem Is Nothing) AndAlso (TypeOf m_StartItem Is IProgressBarProvider) AndAlso (m_StartItem.Visible) Then
                Return CType(m_StartItem, IProgressBarProvider).ProgressBarText
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            If (Not m_splash Is Nothing) AndAlso (TypeOf m_Splash Is IProgressBarProvider) AndAlso (m_Splash.Visible) Then
                CType(m_Splash, IProgressBarProvider).ProgressBarText = value
                If Interactive Then Me.DoEvents()
            ElseIf ((Not m_StartItem Is Nothing) AndAlso (TypeOf m_StartItem Is IProgressBarProvider) AndAlso (m_StartItem.Visible)) Then
                CType(m_StartItem, IProgressBarProvider).ProgressBarText = value
                If Interactive Then Me.DoEvents()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same routing as StatusProgressText; without a visible provider, Nothing becomes 0.0.
    ''' </summary>
    Public Property StatusProgressPercent As Double
        Get
            If (Not m_splash Is Nothing) AndAlso (TypeOf m_Splash Is IProgressBarProvider) AndAlso (m_Splash.Visible) Then
                Return CType(m_Splash, IProgressBarProvider).ProgressBarPercent
            ElseIf (Not m_StartItem Is Nothing) AndAlso (TypeOf m_StartItem Is IProgressBarProvider) AndAlso (m_StartItem.Visible) Then
                Return CType(m_StartItem, IProgressBarProvider).ProgressBarPercent
            Else
                Return Nothing
            End If
        End Get
        Set(value As Double)
            If (Not m_splash Is Nothing) AndAlso (TypeOf m_Splash Is IProgressBarProvider) AndAlso (m_Splash.Visible) Then
                CType(m_Splash, IProgressBarProvider).ProgressBarPercent = value
                If Interactive Then Me.DoEvents()
            ElseIf ((Not m_StartItem Is Nothing) AndAlso (TypeOf m_StartItem Is IProgressBarProvider) AndAlso (m_StartItem.Visible)) Then
                CType(m_StartItem, IProgressBarProvider).ProgressBarPercent = value
                If Interactive Then Me.DoEvents()
            End If
        End Set
    End Property

#End Region

#Region " MsgBox/InputBox "

    ''' <summary>
    ''' Replaces each "[{key}]" placeholder case-insensitively in both strings, e.g. {"Name" to
    ''' "Report"} turns "Delete [{name}]?" into "Delete Report?". Keys and values go through CStr. A
    ''' Nothing dictionary leaves both unchanged, and a value containing another placeholder may be
    ''' expanded by a later entry.
    ''' </summary>
    Private Shared Sub ReplaceWith(Dictionary As IDictionary, ByRef Caption As String, ByRef Title As String)
        If Dictionary Is Nothing Then Return
        Dim de As DictionaryEntry
        Dim ide As IDictionaryEnumerator = Dictionary.GetEnumerator
        Do While ide.MoveNext

            de = CType(ide.Current, DictionaryEntry)
            Dim Key As String = "[{" & CStr(de.Key) & "}]"
            If InStr(Caption, Key, CompareMethod.Text) > 0 Then
                Caption = Replace(Caption, Key, CStr(de.Value), 1, -1, CompareMethod.Text)
            End If

            If InStr(Title, Key, CompareMethod.Text) > 0 Then
                Title = Replace(Title, Key, CStr(de.Value), 1, -1, CompareMethod.Text)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Hides balloons and takes the owner form from the item's host. In edit mode it uses the edit
    ''' item and its host form instead. The owner's TopMost is turned off for the duration and
    ''' restored afterwards. The modal path returns the button pressed; the info path returns
    ''' Cancel.
    ''' </summary>
    Private Shared Function InvokeBox(BItem As BusinessItem,
                                      MessageBox As IMessageBox,
                                      Style As BoxStyle,
                                      Title As String) As MessageBoxButton

        Dim MB As MessageBoxButton = MessageBoxButton.Cancel

        Control.HideBalloons(Nothing)

        Dim form As Form = Nothing
        If Not BItem.Host Is Nothing Then
            form = BItem.Host.GetForm
        End If

        ' In edit mode the dialog belongs to the item being edited, so its form becomes the owner.
        If (Not BItem.Host Is Nothing) AndAlso BItem.Host.Editmode AndAlso (Not BItem.Host.EditItem Is Nothing) Then
            BItem = BItem.Host.EditItem
            form = BItem.Host.GetForm
        End If

        Dim IsTopMost As Boolean = False


        If Not form Is Nothing Then
            IsTopMost = form.TopMost
            form.TopMost = False 'MessageBox must not be hidden by it´s owner
        End If

        Dim Frm As Form = MessageBox.Instance

        Frm.Activate()

        Frm.Focus()
        Frm.Text = Title
        Frm.TopLevel = True
        Frm.ShowInTaskbar = True

        Select Case Style
            Case BoxStyle.MessageBox
                ' Saves the hourglass count and forces the default cursor during the dialog, then
                ' restores the count, e.g. hg = 3: it is set to 1, End makes it 0 with the default
                ' cursor; afterwards it is set to 2, and Hourglass raises it to 3 with the wait
                ' cursor if not silenced.
                Dim hg As Integer = BItem.Application.m_HourglassCount
                BItem.Application.m_HourglassCount = 1
                BItem.Application.EndHourglass()
                Try
                    Frm.ShowDialog(form)
                Finally
                    BItem.Application.m_HourglassCount = hg - 1
                    BItem.Application.Hourglass()
                End Try

                ' The result is read before Dispose because the message box object is no longer
                ' used after that.
                MB = MessageBox.Result

                Frm.Dispose()
                Frm = Nothing

                ' Pumps messages once the dialog is gone so the owner repaints.
                BItem.Application.DoEvents()
            Case BoxStyle.InfoBox
                ' The info box is owned by the form so it stays above it while the caller
                ' continues; MB stays Cancel.
                Frm.Owner = form
                Frm.Show()
        End Select

        If Not form Is Nothing Then
            form.TopMost = IsTopMost 'Restore whatever it was before
        End If

        Return MB
    End Function

    ''' <summary>
    ''' Fails outside interactive mode. Placeholders are replaced, and ButtonCaptionKeys is split at
    ''' ";" into custom captions, e.g. "Yes;No" gives two. The message box comes from the container.
    ''' Any exception, including the interactive check, is printed to the console and the function
    ''' then returns MessageBoxButton's default value.
    ''' </summary>
    Public Shared Function MsgBox(BItem As BusinessItem,
                     CurrentPrompt As String,
                     Optional CurrentTitle As String = "Prime",
                     Optional Style As MessageBoxStyle = MessageBoxStyle.Exclamation,
                     Optional Buttons As MessageBoxButtonStyle = MessageBoxButtonStyle.OKOnly,
                     Optional ReplaceTable As IDictionary = Nothing,
                     Optional ButtonCaptionKeys As String = "") _
                   As MessageBoxButton

        Try
            If Not BItem.Application.Interactive Then
                Throw New BW2Exception("Non-Interactive Mode forbids MessageBoxes")
            End If

            ReplaceWith(ReplaceTable, CurrentPrompt, CurrentTitle)

            Dim ButtonCaptions() As String = Nothing

            If ButtonCaptionKeys <> "" Then ButtonCaptions = Split(ButtonCaptionKeys, ";")

            Dim msgBoxInstance As IMessageBox = ContainerFactory.GetItem(Of IMessageBox)(Nothing)
            msgBoxInstance.Init(BItem, CurrentPrompt, CurrentTitle, Style, Buttons, ButtonCaptions)

            Return InvokeBox(BItem, msgBoxInstance, BoxStyle.MessageBox, CurrentTitle)


        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' Returns the modeless form so the caller can close it later. On any exception, including
    ''' non-interactive mode, the error goes to the console and the result is Nothing.
    ''' </summary>
    Public Shared Function InfoBox(BItem As BusinessItem,
                      CurrentPrompt As String,
                      Optional CurrentTitle As String = "Prime",
                      Optional Style As MessageBoxStyle = MessageBoxStyle.Exclamation,
                      Optional Buttons As MessageBoxButtonStyle = MessageBoxButtonStyle.OKOnly,
                      Optional ReplaceTable As IDictionary = Nothing) _
                    As Form

        Try
            If Not BItem.Application.Interactive Then
                Throw New BW2Exception("Non-Interactive Mode forbids MessageBoxes")
            End If

            ReplaceWith(ReplaceTable, CurrentPrompt, CurrentTitle)

            Dim msgBox As IMessageBox = ContainerFactory.GetItem(Of IMessageBox)(Nothing)
            msgBox.Init(BItem, CurrentPrompt, CurrentTitle, Style, Buttons, Nothing)
            msgBox.InitInfoBox()
            InvokeBox(BItem, msgBox, BoxStyle.InfoBox, CurrentTitle)
            Return msgBox.Instance

        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Console.WriteLine(ex.StackTrace)
        End Try
    End Function


    ''' <summary>
    ''' Creates a text box host item under BItem from a fixed business-object GUID and returns what
    ''' it yields. The item is disposed in Finally. Errors, including non-interactive mode, are
    ''' logged to the portal trace and give "".
    ''' </summary>
    Public Shared Function InputTextBox(BItem As BusinessItem,
                                    CurrentPrompt As String,
                                    Optional CurrentTitle As String = "Prime",
                                    Optional PictureKey As String = "msgbox2",
                                    Optional DefaultResponse As String = "",
                                    Optional ReplaceTable As IDictionary = Nothing) _
                                   As String
        Dim tb As TextBoxHostItem = Nothing
        Dim res As String = ""
        Try
            If Not BItem.Application.Interactive Then
                Throw New BW2Exception("Non-Interactive Mode forbids InputBoxes")
            End If

            Control.HideBalloons(Nothing)

            ReplaceWith(ReplaceTable, CurrentPrompt, CurrentTitle)

            tb = CType(BItem.CreateItem("a3f5c39d-b7d2-4b14-b0dc-25322be39fa4"), TextBoxHostItem)

            res = tb.ShowTextBox(CurrentPrompt, CurrentTitle, PictureKey, DefaultResponse)

        Catch ex As Exception
            BItem.Portal.Trace.Log(ex, "Failed to get input with an input dialog")
        Finally
            If tb IsNot Nothing Then tb.Dispose()
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Same flow as InputTextBox using a BW2InputBox item, with an optional password character; any
    ''' failure gives "".
    ''' </summary>
    Public Shared Function InputBox(BItem As BusinessItem,
                                    CurrentPrompt As String,
                                    Optional CurrentTitle As String = "Prime",
                                    Optional PictureKey As String = "msgbox2",
                                    Optional DefaultResponse As String = "",
                                    Optional ReplaceTable As IDictionary = Nothing,
                                    Optional UsePasswordChar As Boolean = False) _
                                   As String

        Dim ib As BW2InputBox = Nothing
        Dim res As String = ""
        Try
            If Not BItem.Application.Interactive Then
                Throw New BW2Exception("Non-Interactive Mode forbids InputBoxes")
            End If

            Control.HideBalloons(Nothing)

            ReplaceWith(ReplaceTable, CurrentPrompt, CurrentTitle)

            ib = CType(BItem.CreateItem("060a7f21-597c-4938-b49f-43b0fe4f00c8"), BW2InputBox)

            res = ib.ShowInputBox(CurrentPrompt, CurrentTitle, PictureKey, DefaultResponse, UsePasswordChar)

        Catch ex As Exception
            BItem.Portal.Trace.Log(ex, "Failed to get input with an input dialog")
        Finally
            If ib IsNot Nothing Then ib.Dispose()
        End Try

        Return res

    End Function

    ''' <summary>
    ''' min defaults to DateTime.MinValue, since Nothing converts to it, and max to the last second
    ''' of year 9999. On any error the result stays DateTime.MinValue.
    ''' </summary>
    Public Shared Function InputDate(BItem As BusinessItem,
                                    prompt As String,
                                    defaultResponse As DateTime,
                                    Optional min As DateTime = Nothing,
                                    Optional max As DateTime = #12/31/9999 11:59:59 PM#,
                                    Optional CurrentTitle As String = "Prime",
                                    Optional PictureKey As String = "msgbox2",
                                    Optional ReplaceTable As IDictionary = Nothing) _
                                   As DateTime

        Dim ib As InputDateBox = Nothing
        Dim res As DateTime = Nothing
        Try
            If Not BItem.Application.Interactive Then
                Throw New BW2Exception("Non-Interactive Mode forbids InputBoxes")
            End If

            Control.HideBalloons(Nothing)

            ReplaceWith(ReplaceTable, prompt, CurrentTitle)

            ib = CType(BItem.CreateItem("acd40b5c-8461-4e07-848b-6009bb8220f7"), InputDateBox)
            res = ib.ShowInputBox(prompt, defaultResponse, min, max, CurrentTitle, PictureKey)

        Catch ex As Exception
            BItem.Portal.Trace.Log(ex, "Failed to get input with an input dialog")
        Finally
            If ib IsNot Nothing Then ib.Dispose()
        End Try

        Return res

    End Function


    ''' <summary>
    ''' Integer.MinValue is the result when anything fails, including non-interactive mode.
    ''' </summary>
    Public Shared Function InputInteger(BItem As BusinessItem,
                                    prompt As String,
                                    defaultResponse As Integer,
                                    min As Integer,
                                    max As Integer,
                                    Optional CurrentTitle As String = "Prime",
                                    Optional PictureKey As String = "msgbox2",
                                    Optional ReplaceTable As IDictionary = Nothing) _
                                   As Integer
        Dim ib As InputIntegerBox = Nothing
        Dim res As Integer = Integer.MinValue
        Try
            If Not BItem.Application.Interactive Then
                Throw New BW2Exception("Non-Interactive Mode forbids InputBoxes")
            End If

            Control.HideBalloons(Nothing)

            ReplaceWith(ReplaceTable, prompt, CurrentTitle)

            ib = CType(BItem.CreateItem("93e10ae0-347d-4ca9-af7f-5c50e71a59d5"), InputIntegerBox)
            res = ib.ShowInputBox(prompt, defaultResponse, min, max, CurrentTitle, PictureKey)

        Catch ex As Exception
            BItem.Portal.Trace.Log(ex, "Failed to get input with an input dialog")
        Finally
            If ib IsNot Nothing Then ib.Dispose()
        End Try

        Return res
    End Function


    ''' <summary>
    ''' Decimal.MinValue is the result when anything fails, including non-interactive mode.
    ''' </summary>
    Public Shared Function InputDecimal(BItem As BusinessItem,
                                    prompt As String,
                                    defaultResponse As Decimal,
                                    min As Decimal,
                                    max As Decimal,
                                    Optional CurrentTitle As String = "Prime",
                                    Optional PictureKey As String = "msgbox2",
                                    Optional ReplaceTable As IDictionary = Nothing) _
                                   As Decimal
        Dim ib As InputDecimalBox = Nothing
        Dim res As Decimal = Decimal.MinValue
        Try
            If Not BItem.Application.Interactive Then
                Throw New BW2Exception("Non-Interactive Mode forbids InputBoxes")
            End If

            Control.HideBalloons(Nothing)

            ReplaceWith(ReplaceTable, prompt, CurrentTitle)

            ib = CType(BItem.CreateItem("756dd059-beb4-4317-a13a-76fd0190cc12"), InputDecimalBox)
            res = ib.ShowInputBox(prompt, defaultResponse, min, max, CurrentTitle, PictureKey)

        Catch ex As Exception
            BItem.Portal.Trace.Log(ex, "Failed to get input with an input dialog")
        Finally
            If ib IsNot Nothing Then ib.Dispose()
        End Try

        Return res
    End Function

#End Region

#Region " Statics "

    ''' <summary>
    ''' Set by every constructor, so CurrentInstance reports the most recently constructed
    ''' Application.
    ''' </summary>
    Protected Friend Shared ms_Instance As Application

    Public Shared ReadOnly Property CurrentInstance As Application
        Get
            Return ms_Instance
        End Get
    End Property

#End Region

End Class
