' Backs the portal administration item. On creation it decrypts a license blob stored in
' PortalInfo_Stream, checks it against the item's mutation history and shows the outcome in
' read-only Runtime_* properties. It attaches right-click menus and a toolbar entry to the hosted
' solution, lock and integrated-security grids, and routes their clicks to private handlers that
' build DBScript transactions. Login, logout and lock events only set flags, and the grids are
' refreshed once the portal reports that its server event update is complete. Callable actions
' expose maintenance jobs such as re-saving items, restarting services, applying customizations
' and reloading caches.
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Global
Imports OblaTec.BW2Global.Security
Imports System.Security.Cryptography
Imports OblaTec.BW2Browser.JobEngine
Imports System.IO
Imports Nortavex

Namespace SystemSolution
''' <summary>
''' DebuggerStepThrough makes the debugger step over every member here, so stopping inside them
''' needs an explicit breakpoint.
''' </summary>
<System.Diagnostics.DebuggerStepThrough()>
Public Class Portal
	Inherits BusinessObjects.BusinessItem

  ''' <summary>
  ''' Registered with no entries of its own, unlike the three menus below that each get an assigned
  ''' MenuBar.
  ''' </summary>
  Dim m_MenuObjectsGridRightClick As Tools.MenuItem
  Dim m_MenuSolutionsGridRightClick As Tools.MenuItem
  Dim m_MenuLocksGridRightClick As Tools.MenuItem
  Dim m_MenuIntegratedSecurityGridRightClick As Tools.MenuItem
  Private WithEvents m_EditLayoutItem As BusinessObjects.BusinessItem
  Private m_Converting As Boolean = False
  Private m_StopConverting As Boolean = False
  ''' <summary>
  ''' Toolbar cell index returned by AddCell in OnLayout; the SolutionImport button is placed into
  ''' that cell.
  ''' </summary>
  Private m_TBCell As Integer

  Protected Overrides Sub OnCreate()
    MyBase.OnCreate()
    ' Assigning these WithEvents fields is what connects the server-event and lock handlers
    ' further down.
    m_Port = Me.Portal
    m_App = Me.Application


    ' The license blob is only read here, never written back through the property, and it cannot
    ' be edited.
    Properties("PortalInfo_Stream").m_MustNotSave = True
    Properties("PortalInfo_Stream").ReadOnly = True

    m_MenuObjectsGridRightClick = Menus.Add("GridMenuObject", "", "", "")

    m_MenuSolutionsGridRightClick = Menus.Add("GridMenuSolution", "", "", "")
    Dim mb As New Tools.MenuBar
    mb.Add(m_MenuSolutionsGridRightClick.Add("SolutionExport", "ExportSolution", "Export", ""))
    mb.Add(m_MenuSolutionsGridRightClick.Add("SolutionImport", "ImportSolution", "import", "TTTImportSolution"))
    m_MenuSolutionsGridRightClick.AssignedBar = mb

    m_MenuLocksGridRightClick = Menus.Add("GridMenuLocks", "", "", "")
    mb = New MenuBar
    mb.Add(m_MenuLocksGridRightClick.Add("Unlock", "Unlock", "delete", "TTTUnlockItem"))
    m_MenuLocksGridRightClick.AssignedBar = mb

    m_MenuIntegratedSecurityGridRightClick = Menus.Add("GridMenuIntegratedSecurity", "", "", "")
    mb = New MenuBar
    mb.Add(m_MenuIntegratedSecurityGridRightClick.Add("AssignIntegratedSecurity", "AssignWindowsAccount", "true", ""))
    mb.Add(m_MenuIntegratedSecurityGridRightClick.Add("ChangePassword", "ChangePassword", "security_keys", ""))
    m_MenuIntegratedSecurityGridRightClick.AssignedBar = mb

    ' Runtime_* values are computed on every creation and are read-only, so they can only be
    ' filled through OverrideReadOnly below.
    Properties.Add("Runtime_ExpireDate", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True).ReadOnly = True
    Properties.Add("Runtime_LicenseText", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True).ReadOnly = True
    Properties.Add("Runtime_LicenseNumberOfUsers", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True).ReadOnly = True
    Properties.Add("Runtime_LicenseNumberOfUsersConcurrent", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True).ReadOnly = True
    Properties.Add("Runtime_LicenseNumberOfProcessors", BusinessProperty.BusinessPropertyDataTypeEnum.tString, True).ReadOnly = True

    Dim ByteStream() As Byte = Properties("PortalInfo_Stream").Value

    Dim crypto = New CryptoProvider
    ' An empty or missing blob skips decryption and takes the demo branch, which reports
    ' restricted limits.
    If Not ByteStream Is Nothing AndAlso ByteStream.Length > 0 Then
      Dim ht As Hashtable
      Dim Valid As Boolean = True
      Try

        ' The outer table is decrypted with the provider's public key; LicenseExpireDate is stored
        ' as a tick count, hence the CLng into the Date constructor.
        ht = ReadHashTable(ByteStream, CryptoProvider.PublicKey)
        Properties("Runtime_ExpireDate").OverrideReadOnly(New Date(CLng(ht("LicenseExpireDate"))))


        ' The license names one mutation of this item; that mutation must still exist in
        ' tbw2Mutations for the license to count as valid.
        Dim mutID As Long = ht("Mutation_ID")
        Dim mutTable = GetTable("SELECT * FROM tbw2Mutations WHERE Mutation_Item_ID=" & ID)
        Dim i As Integer = mutTable.GetRowIndex(mutID, "Mutation_ID")


        ' The MAC of CompanyCode serves as the key for the second, inner table, which ties the two
        ' tables to the same company code.
        Dim mac() As Byte = crypto.GetMAC(ht("CompanyCode"))
        Dim CompanyGuid As String = ht("CompanyGuid")
        If i < 0 Then
          Valid = False
        Else
          Try
            ' SetBytes refills mutTable from that mutation's Mutation_Changes bytes, and row 0 of
            ' the refilled table is then expected to hold the PortalInfo column.
            ByteStream = mutTable.GetValue(i, "Mutation_Changes")
            mutTable.SetBytes(ByteStream)
            ByteStream = mutTable.GetValue(0, "PortalInfo")
            ht = ReadHashTable(ByteStream, mac)
            ' Validity requires both decoded tables to carry the same CompanyGuid. Any exception
            ' in this nested decode also counts as invalid.
            If ht("CompanyGuid") <> CompanyGuid Then Valid = False
          Catch
            Valid = False
          End Try
        End If

      Catch
        Valid = False
        ht = New Hashtable
      End Try

      If Not Valid Then
        Properties("Runtime_LicenseText").OverrideReadOnly(GetCaptionByKey("Invalid License"))
      Else
        Properties("Runtime_LicenseText").OverrideReadOnly(GetCaptionByKey(ht("LicenseText")))
        Properties("Runtime_LicenseNumberOfUsers").OverrideReadOnly(GetCaptionByKey(ht("LicenseNumberOfUsers")))
        ' Appending "" turns a missing LicenseNumberOfUsersConcurrent entry into an empty string,
        ' so GetCaptionByKey is not passed Nothing for that key.
        Properties("Runtime_LicenseNumberOfUsersConcurrent").OverrideReadOnly(GetCaptionByKey(ht("LicenseNumberOfUsersConcurrent") & ""))
        Properties("Runtime_LicenseNumberOfProcessors").OverrideReadOnly(GetCaptionByKey(ht("LicenseNumberOfProcessors")))
      End If

    Else
      Properties("Runtime_ExpireDate").OverrideReadOnly(New Date(2004, 12, 31))

      Properties("Runtime_LicenseText").OverrideReadOnly(GetCaptionByKey("DemoLicense"))
      Properties("Runtime_LicenseNumberOfUsers").OverrideReadOnly(GetCaptionByKey("Restricted"))
      Properties("Runtime_LicenseNumberOfUsersConcurrent").OverrideReadOnly(GetCaptionByKey("Restricted"))
      Properties("Runtime_LicenseNumberOfProcessors").OverrideReadOnly(GetCaptionByKey("Restricted"))
    End If

    ' An item without an ID is shown read-only.
    If ID = 0 Then [ReadOnly] = True

  End Sub

  ''' <summary>
  ''' Expects an Int32 pair count followed by that many key/value strings in BinaryReader's
  ''' length-prefixed format. A count of zero or less yields an empty table, and a repeated key
  ''' keeps its last value. With no key the bytes are parsed as they are, without decryption.
  ''' </summary>
  Private Function ReadHashTable(ByVal b() As Byte, Optional ByVal key() As Byte = Nothing) As Hashtable
    Dim ht As New Hashtable
    If Not key Is Nothing Then
      Dim ce As New CryptoProvider
      b = ce.Decrypt(b, key)
    End If
    Dim ms As New MemoryStream(b, False)
    Dim br As New BinaryReader(ms)
    Dim i As Int32 = br.ReadInt32
    Do While i > 0
      i -= 1
      Dim k As String = br.ReadString
      Dim v As String = br.ReadString
      ht(k) = v
    Loop
    br.Close()
    ms.Close()

    Return ht
  End Function

  Private WithEvents m_Port As OblaTec.BW2Browser.Portal
  ''' <summary>
  ''' Only login and logout events matter, and only while this item and an already shown TGSessions
  ''' grid are visible; the refresh itself is deferred.
  ''' </summary>
  Private Sub m_Port_ServerEvent(ByVal se As ServerEvent) Handles m_Port.ServerEvent
    Select Case se.ServerEvent_Type_ID
    Case ServerEventEnum.LoginEvent, ServerEventEnum.LogoutEvent
      If Visible Then
        If (Not Host("TGSessions") Is Nothing) AndAlso (Not Host("TGSessions").NotYetVisible) Then
          m_TGSessionsRefreshNeeded = True
        End If
      End If
    End Select
  End Sub

  ''' <summary>
  ''' These flags batch refreshes: any number of events before ServerEventUpdateComplete leads to a
  ''' single RefreshData for each grid.
  ''' </summary>
  Private m_TGLocksRefreshNeeded As Boolean = False
  Private m_TGSessionsRefreshNeeded As Boolean = False

  ''' <summary>
  ''' Clears each flag after refreshing, so a grid reloads only if an event arrived since the last
  ''' completion.
  ''' </summary>
  Private Sub m_Port_ServerEventUpdateComplete() Handles m_Port.ServerEventUpdateComplete
    If m_TGSessionsRefreshNeeded Then
      CType(Host("TGSessions"), Controls.TreeGrid).RefreshData()
      m_TGSessionsRefreshNeeded = False
    End If

    If m_TGLocksRefreshNeeded Then
      CType(Host("TGLocks"), Controls.TreeGrid).RefreshData()
      m_TGLocksRefreshNeeded = False
    End If
  End Sub

  Private WithEvents m_App As Application
  ''' <summary>
  ''' Lock and unlock notifications use the same visibility test as the session handler and only
  ''' mark TGLocks for a refresh.
  ''' </summary>
  Private Sub m_App_ItemLocked1(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo) Handles m_App.ItemLocked
    If Visible AndAlso Not Host("TGLocks") Is Nothing AndAlso Not Host("TGLocks").NotYetVisible Then m_TGLocksRefreshNeeded = True
  End Sub
  Private Sub m_App_ItemUnlocked1(ByVal ItemID As Long, ByVal boi As Infos.BusinessObjectInfo) Handles m_App.ItemUnlocked
    If Visible AndAlso Not Host("TGLocks") Is Nothing AndAlso Not Host("TGLocks").NotYetVisible Then m_TGLocksRefreshNeeded = True
  End Sub


  ''' <summary>
  ''' Handles the grid menu keys defined in OnCreate, then always hands the click to the base class,
  ''' whether or not the key matched here.
  ''' </summary>
  Protected Friend Overrides Sub OnMenuItemClickInternal(ByVal sender As Tools.MenuItem, ByVal Button As System.Windows.Forms.MouseButtons)
    Select Case sender.Key
    Case "AssignIntegratedSecurity"
      AssignIntegratedSecurity()
    Case "ChangePassword"
      ChangePassword()
    Case "Unlock"
      UnlockItems
    Case "SolutionExport"
      With CType(Host("TreeGridBusinessSolutions"), Controls.TreeGrid).InnerTable
        ' The solution comes from the Stream_ID column of the grid's current row; export runs
        ' inside ExecuteAsInteractive, and the Finally block always ends the hourglass.
        Dim businessSolutionInfo = Me.Portal.ConfigurationInfo.BusinessSolutionInfos(CLng(.Columns.Column("Stream_ID").Value))
        Me.ExecuteAsInteractive(
          Sub(i As IInteractive)
            Me.Application.Hourglass
            Try
              Me.Portal.ExportSolution(businessSolutionInfo.GUID, Nothing)
            Finally
              Me.Application.EndHourglass
            End Try
          End Sub)
      End With
    Case "SolutionImport"
      SolutionImport
    End Select
    MyBase.OnMenuItemClickInternal(sender, Button)
  End Sub

  ''' <summary>
  ''' Adds one UnlockItem call per selected TGLocks row to a single transaction, then asks for
  ''' confirmation. Only OK executes it, while the grid refreshes either way. If no row is selected,
  ''' nothing is asked or executed. The Finally block disposes the script on every path.
  ''' </summary>
  Private Sub UnlockItems()
    Dim tg = CType(Host("TGLocks"), Controls.TreeGrid)
    Dim ttbl = tg.InnerTable
    Dim Count As Integer
    Dim dbs As DBScript = Me.Application.CreateDBScript
    Try
    dbs.AddBeginTransaction()
    For i As Integer = 0 To ttbl.RowCount - 1
      If ttbl.Rows.Selected(i) Then
        Me.Portal.UnlockItem(dbs, ttbl.GetValue(i, "ItemLock_Item_ID"), ttbl.GetValue(i, "ItemLock_Item_BOID"), ttbl.GetValue(i, "ItemLock_InstanceGuid"))
        Count += 1
      End If
    Next
    dbs.AddCommitAllTransactionsOnExecute()
    If Count > 0 Then
      Dim ht As New Hashtable
      Dim LockCaptionKey As String = "RemoveLockQuestion"
      ht.Add("LockCount", Count.ToString)
      ' The caption key picks singular or plural: Count 3 gives RemoveLocksQuestion with LockCount
      ' "3", and Count 1 keeps RemoveLockQuestion.
      If Count > 1 Then LockCaptionKey = "RemoveLocksQuestion"

      Dim i = Nortavex.ContainerFactory.GetItem(Of IInteractive)()
      i.Init(Me)
      If i.Ask(New AskInformationInfo(Of OkCancelResult) With {.Message = LockCaptionKey, .ReplaceTable = ht}) = OkCancelResult.OK Then
        dbs.Execute()
      End If

      tg.RefreshData()
    End If
    Finally
      dbs.Dispose()
    End Try

  End Sub

  ''' <summary>
  ''' Links the current TGIntegratedSecurity user to a directory account. The entered name is first
  ''' looked up as a user name, then as a principal name. When both lookups return an empty string,
  ''' User_WindowsUserGuid is set to NULL, which removes the link.
  ''' </summary>
  Private Sub AssignIntegratedSecurity()
    Dim lUsers As Table = LDAP.GetUserTable()
    Dim tgIntegratedSecurityUsers = CType(Host("TGIntegratedSecurity"), Controls.TreeGrid)
    Dim tIntegratedSecurityUsers = tgIntegratedSecurityUsers.InnerTable

    ' The input box is pre-filled with the User_Code of the grid's current row.
    Dim defaultValue As String = CStr(tIntegratedSecurityUsers.GetValue(tIntegratedSecurityUsers.CurrentRowIndex, "User_Code"))
    defaultValue = InputBox("Username", "BusinessWideWeb", "msgbox2", defaultValue)
    Dim g As String = LDAP.GetUserGuid(defaultValue)

    If g = "" Then
      g = LDAP.GetUserGuidByPricipalName(defaultValue)
    End If

    Dim User_ID As Long = tIntegratedSecurityUsers.GetValue(tIntegratedSecurityUsers.CurrentRowIndex, "User_ID")
    Dim Script As DBScript = Me.Application.CreateDBScript()
    Script.AddBeginTransaction()
    If g <> "" Then
      Script.AddSQL("UPDATE tbw2Users SET User_WindowsUserGuid='" & g.Replace("'", "''") & "' WHERE User_ID=" & User_ID)
    Else
      Script.AddSQL("UPDATE tbw2Users SET User_WindowsUserGuid = NULL WHERE User_ID=" & User_ID)
    End If

    ' Execute and RefreshData run in Try so that the script is disposed even when the update
    ' fails.
    Script.AddCommitAllTransactionsOnExecute()
    Try
      Script.Execute()
      tgIntegratedSecurityUsers.RefreshData()
    Finally
      Script.Dispose()
    End Try
  End Sub

  Private Sub ChangePassword()
    Dim tIntegratedSecurityUsers = CType(Host("TGIntegratedSecurity"), Controls.TreeGrid).InnerTable

    Dim User_ID As Long = tIntegratedSecurityUsers.GetValue(tIntegratedSecurityUsers.CurrentRowIndex, "User_ID")
    ' DirectCast throws InvalidCastException if the created item is not a UserChangePassword, so
    ' SetUserID is called only on that type.
    Dim item As BusinessObjects.BusinessItem = CreateItem("8b2eed10-6d30-4a1a-b03d-c1b32523cbf6", False)
    DirectCast(item, UserChangePassword).SetUserID(User_ID)
    item.ShowDialog()
  End Sub

  Private Sub SolutionImport()
    Dim sii As New SolutionImportWizard(Me)
    sii.SolutionImport()
  End Sub

  ''' <summary>
  ''' Closes the layout item as soon as it leaves edit mode and clears the field, which also stops
  ''' its events from reaching this handler.
  ''' </summary>
  Private Sub m_EditLayoutItem_LeaveEditmode(ByVal sender As BusinessObjects.BusinessItem) Handles m_EditLayoutItem.LeaveEditmode
    m_EditLayoutItem.Close()
    m_EditLayoutItem = Nothing
  End Sub


  Protected Overrides Sub OnLayout()
    MyBase.OnLayout()

    ' The solutions grid is used without a Nothing check, whereas TGLocks and TGIntegratedSecurity
    ' are wired only when they are hosted.
    Dim tgs = CType(Host("TreeGridBusinessSolutions"), TreeGrid)
    Dim mb = m_MenuSolutionsGridRightClick.AssignedBar
    tgs.RowContextMenu = mb
    Dim tb = tgs.ToolBar
    m_TBCell = tb.AddCell(False)
    tb.Add(Menus("SolutionImport"), True, m_TBCell)
    tb.Refresh()

    tgs = CType(Host("TGLocks"), TreeGrid)
    If Not tgs Is Nothing Then
      mb = m_MenuLocksGridRightClick.AssignedBar
      tgs.RowContextMenu = mb
    End If


    tgs = CType(Host("TGIntegratedSecurity"), TreeGrid)
    If Not tgs Is Nothing Then
      mb = m_MenuIntegratedSecurityGridRightClick.AssignedBar
      tgs.RowContextMenu = mb
    End If


    ' Hides the license generation button when it is hosted; any exception raised while doing so
    ' is ignored.
    Try
      If Not Host("ButtonGenerateLicense") Is Nothing Then Host("ButtonGenerateLicense").Visible = False
    Catch
    End Try

  End Sub

  ''' <summary>
  ''' Renders the item's browse layout in FormHostConvert to capture a layout stream. If the item
  ''' has a Layout, that layout is shown through a second instance, and the regenerated stream is
  ''' written back to Layout. BrowseLayout then receives whichever stream b holds last.
  ''' </summary>
  Private Sub UpdateItem(ByVal ID As Int64)
    Dim fhconvert As FormHost = Host("FormHostConvert")

    fhconvert.ShowBrowseLayout(ID)
    Dim b() As Byte = fhconvert.BusinessItem.GetLayoutStream()

    fhconvert.BusinessItem.Close()

    Dim bir As BusinessObjects.BusinessItem = OpenItem(ID)
    Dim biq As BusinessObjects.BusinessItem = CreateItem(ID, CType(Nothing, Database.DBScript), False)
    If bir.Properties("Layout").Value Is Nothing = False Then
      b = bir.Properties("Layout").Value
      biq.Show(b, fhconvert)
      b = biq.GetLayoutStream()
      bir.Properties("Layout").Value = b
    End If

    ' Pumps pending UI work before and after assigning BrowseLayout, before the item is saved.
    Me.Application.DoEvents(True)
    bir.Properties("BrowseLayout").Value = b
    Me.Application.DoEvents(True)

    bir.SaveAndClose()
    biq.Close()

  End Sub


  ''' <summary>
  ''' Shared between runs: a click while a loop is active clears this flag, and the running loop
  ''' sees that after its current item and stops.
  ''' </summary>
  Private m_LoopingStreamObjects As Boolean = False
  <CallableAction(CallableActionMode.None)> _
  Public Sub LoopStreamObjects()
    ' A second invocation only requests a stop and returns. Such a re-entrant click can arrive
    ' through the DoEvents calls inside the loop.
    If m_LoopingStreamObjects Then
      m_LoopingStreamObjects = False
      Return
    End If
    If Host Is Nothing Then Return
    Dim caption As String = CType(Host("ButtonLoopStreamObjects"), Controls.Button).CaptionKey
    CType(Host("ButtonLoopStreamObjects"), Controls.Button).CaptionKey = "stop"
    m_LoopingStreamObjects = True
    Me.Application.Hourglass()
    Me.Application.StatusProgressVisible = True

    Me.Application.StatusProgressText = "gathering information"

    ' For each of these five object types, every item whose Item_BOID points to that type is
    ' opened, updated when it is a BusinessObjectBase, and saved again.
    Dim streamguids() As String = {"6757bd16-bb73-4418-96b9-0371e087edee", "957f6f11-c47e-4237-aab4-8cf31318fd22", "fdd6c153-1360-46b2-b4cf-6d31648c4f6c", "a7c63bd7-ce6a-40c9-825c-220ea34903b1", "3231470f-6b50-41a5-827b-26280d49c25d"}
    Dim sqls(streamguids.GetUpperBound(0)) As String
    For i As Int32 = 0 To streamguids.GetUpperBound(0)
      sqls(i) = "SELECT tbw2Items_1.Item_ID "
      sqls(i) &= "FROM tbw2Items INNER JOIN "
      sqls(i) &= "tbw2Items tbw2Items_1 ON tbw2Items.Item_ID = tbw2Items_1.Item_BOID "
      sqls(i) &= "WHERE (tbw2Items.Item_Guid = '" & streamguids(i) & "')"
    Next

    Dim tabs() As Table = GetTables(sqls)
    Dim Count As Int32
    For i As Int32 = 0 To streamguids.GetUpperBound(0)
      Count += tabs(i).RowCount
    Next
    Dim alstitle As New ArrayList
    Dim r As Int32

    For i As Int32 = 0 To streamguids.GetUpperBound(0)
      Dim boi = Me.Portal.ConfigurationInfo.BusinessObjectInfos(streamguids(i))
      Dim title As String = "looping " & boi.Code

      For j As Int32 = 0 To tabs(i).RowCount - 1
        Dim id As Integer
        Dim bi As BusinessItem = Nothing
        Try
          r += 1
          ' Progress counts items across all types: three types with 10 rows each give Count 30,
          ' and the 15th item shows 50. The division runs only inside the row loop, so Count is
          ' never zero there.
          Me.Application.StatusProgressPercent = r / Count * 100
          Me.Application.StatusProgressText = title & " " & j & "/" & tabs(i).RowCount
          id = tabs(i).GetValue(j, "Item_ID")

          bi = OpenItem(id)
          System.Console.WriteLine("______________________________________________________________________________")
          If bi.Properties.Exists("Code") Then
            System.Console.WriteLine(bi.ID & ": " & bi.Properties("Code").Value)
          Else
            System.Console.WriteLine(bi.ID)
          End If
          System.Console.WriteLine("______________________________________________________________________________")
          If TypeOf bi Is BusinessObjectBase Then
            Me.Application.StatusProgressText = title & " " & j & "/" & tabs(i).RowCount & " refreshing properties"
            System.Windows.Forms.Application.DoEvents()
            CType(bi, BusinessObjectBase).UpdateTable()
          End If
          System.Windows.Forms.Application.DoEvents()
          bi.SaveAndClose()

          System.Windows.Forms.Application.DoEvents()
          Me.Application.DoEvents(True)
        Catch ex As Exception
          If bi IsNot Nothing Then bi.Close()
          alstitle.Add(id & " " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf)
        End Try
        If m_LoopingStreamObjects = False Then Exit For
      Next j
      If m_LoopingStreamObjects = False Then Exit For
    Next i
    For i As Int32 = 0 To alstitle.Count - 1
      System.Console.WriteLine("error in item_id: " & alstitle(i) & " --------------------")
    Next

    Me.Application.StatusProgressVisible = False
    Me.Application.EndHourglass()
    ' Restores the button caption saved before it was switched to "stop", and resets the flag for
    ' the next run.
    CType(Host("ButtonLoopStreamObjects"), Controls.Button).CaptionKey = caption
    m_LoopingStreamObjects = False
  End Sub

  <CallableAction(CallableActionMode.None)>
  Public Sub RegenerateMutations()
    Me.Portal.RegenerateMutations()
  End Sub

  <CallableAction(CallableActionMode.None)>
  Public Sub RestartService()
    Using ds = Me.Application.CreateDBScript
      ds.AddBeginTransaction()
      ds.AddCommitAllTransactionsOnExecute

      ' Queues a RestartService job under a fresh guid inside a transaction; the service restart
      ' happens when that job is processed, not in this call.
      JobEngine.JobEngine.AddJobToDBScript(ds, "RestartService", System.Guid.NewGuid.ToString, New Specialized.NameValueCollection, 0, "")
      ds.Execute()
    End Using

  End Sub

  <CallableAction(CallableActionMode.None)>
  Public Sub RestartWebServer()
    Using ds = Me.Application.CreateDBScript
      ' Posts a ShuttingDownEvent with Long.MaxValue in the id arguments and this item's ID; the
      ' cache update that DBScript would otherwise perform automatically is turned off for this
      ' script.
      ds.AutomaticCacheUpdate = False
      ds.AddBeginTransaction()
      Me.Portal.PostServerEvent(ds, ServerEventEnum.ShuttingDownEvent, Long.MaxValue, Long.MaxValue, Me.ID, Long.MaxValue, "Web server manual restart", "")
      ds.AddCommitAllTransactionsOnExecute
      ds.Execute()
    End Using
  End Sub

  <CallableAction(CallableActionMode.None)>
  Public Sub ApplyCustomizations()
    ' Only solution developers may run this; anyone else gets a BW2SecurityException before any
    ' customization is resolved.
    If Not Me.Portal.User.IsSolutionDeveloper Then
      Throw New BW2SecurityException("Only solution developer can apply customizations")
    End If

    Dim customizations As IEnumerable(Of IPortalCustomization) = Nortavex.ContainerFactory.GetItem(Of IEnumerable(Of IPortalCustomization))()
    If Not customizations.Any() Then
      Me.ShowInformation("No customizations to apply", "Prime")
      Return
    End If

    ' Confirmation lists the count and the names of all registered customizations; anything other
    ' than OK aborts before any customization is applied.
    If Me.Ask(Of IInteractive)(OkCancelResult.Cancel, $"Apply {customizations.Count()} customizations: {String.Join(",", customizations)} ?", "Prime") <> OkCancelResult.OK Then
      Return
    End If

    For Each customization In customizations
      Dim results = customization.Apply(Me)

      ' Each customization's results go to their own file in TempPath with a millisecond
      ' timestamp; write errors are ignored, and the dialog still links to that path.
      Dim filename = Path.Combine(Me.Portal.TempPath, $"Error {DateTime.Now:yyyy-MM-dd--HH-mm-ss-fff}.txt")
      Try
        File.WriteAllText(filename, String.Join(vbCrLf, results), System.Text.Encoding.UTF8)
      Catch ex As Exception
      End Try

      ' Any Failed result wins over everything else. All returns True for an empty result list, so
      ' a customization with no results is reported as up to date.
      If results.Any(Function(x) x.Status = ApplyCustomizationStatus.Failed) Then
        Me.ShowInformation($"Customization {customization.Name}: Applied with errors!{vbCrLf}<href=file://{filename}>Details...</href>", "Prime", True)
      ElseIf results.All(Function(x) x.Status = ApplyCustomizationStatus.UpToDate) Then
        Me.ShowInformation($"Customization {customization.Name}: Up-to-date.{vbCrLf}<href=file://{filename}>Details...</href>", "Prime")
      Else
        Me.ShowInformation($"Customization {customization.Name}: Applied successfully.{vbCrLf}<href=file://{filename}>Details...</href>", "Prime")
      End If

    Next

  End Sub

  <CallableAction(CallableActionMode.SharedAction)>
  Public Shared Sub RebuildItemCache(aci As ActionCallerInfo)
    Infos.BusinessObjectInfo.CreateAllCacheEntries()
  End Sub

  <CallableAction(CallableActionMode.None)>
  Public Sub FindConflictsAndDelete()
    ' Exceptions from the conflict search are swallowed, so the caller receives no error report.
    Try
      Me.Portal.FindConflictsAndDelete()
    Catch ex As Exception
    End Try
  End Sub

  <CallableAction(CallableActionMode.None)>
  Public Sub RegenerateContentTypeProperties()
    ' The progress bar is shown only if a provider exists, and it is passed to the regeneration
    ' even when it is Nothing.
    Me.ExecuteAsInteractive(
      Sub(i As IInteractive)
        If Me.Application.ProgressBarProvider IsNot Nothing Then Me.Application.ProgressBarProvider.ProgressBarVisible = True
        Me.Portal.RegenerateContentTypeProperties(Me.Application.ProgressBarProvider, False)
        If Me.Application.ProgressBarProvider IsNot Nothing Then Me.Application.ProgressBarProvider.ProgressBarVisible = False
      End Sub)
  End Sub

  <CallableAction(CallableActionMode.None)>
  Public Sub ReloadAllCachedData()
    If Me.Application.ProgressBarProvider IsNot Nothing Then Me.Application.ProgressBarProvider.ProgressBarVisible = True
    Me.Portal.ReloadAllCachedData(Me.Application.ProgressBarProvider)
    If Me.Application.ProgressBarProvider IsNot Nothing Then Me.Application.ProgressBarProvider.ProgressBarVisible = False
  End Sub

  ''' <summary>
  ''' Sends the delete menu of TGLocks to UnlockItems, and turns an open on TGServerLog into a
  ''' dialog showing that row's ServerLog_Text. Only the log case marks the event as handled.
  ''' </summary>
  Protected Overrides Sub OnControlEvent(sender As Forms.Control, e As Forms.ControlEventArg)
    If e.Name = "MenuItem.DeleteItem" AndAlso sender.Name = "TGLocks" Then
      UnlockItems
    ElseIf e.Name = "MenuItem.OpenItem" AndAlso sender.Name = "TGServerLog" Then
      e.Handled = True
      Dim txt = CStr(CType(sender, Controls.TreeGrid).InnerTable.GetValue("ServerLog_Text"))
      Dim i = Nortavex.ContainerFactory.GetItem(Of IInteractive)()
      i.Init(Me)
      i.ShowInformation(New ShowInformationInfo With {.Message = txt, .Title = "PelriVexLog"})
    End If

  End Sub

End Class

End Namespace
