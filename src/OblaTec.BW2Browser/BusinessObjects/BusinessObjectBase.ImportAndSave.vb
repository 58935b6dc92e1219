' Imports binary item tables into the database, keeps each business object's item tables in step
' with its declared tables when it is saved, and rebuilds XML copies of its actions and layouts.
' It also holds a content group item and a wizard for picking table names. Both import actions
' share one flow: pick files, read each file's header, let Portal.ImportTable queue the rows into
' one DBScript inside a single transaction, resolve deferred references, then execute once.
' OnSaveInternal compares the tables from GetItemTables with those recorded in the configuration
' and queues INSERT and DELETE statements for the difference. The wizard fills its lists in
' OnCreate, binds them in OnLayout, and exposes the chosen entries through GetSelected, with the
' Button property telling OK from Cancel.
Imports OblaTec.BW2Browser.BusinessObjects.BusinessObjectBase.StringConstants
Imports OblaTec.BW2Browser.Tools.ListItems
Imports Control = OblaTec.BW2Browser.Forms.Control
Imports ControlEventArg = OblaTec.BW2Browser.Forms.ControlEventArg
Imports Translation = OblaTec.BW2Browser.BusinessObjects.BusinessObjectBase.Translation
Imports ImageKeyAttribute = OblaTec.BW2Browser.BusinessObjects.BusinessObjectBase.ImageKeyAttribute
Imports System.Web.HttpUtility
Imports OblaTec.BW2Browser.Infos
Imports System.Xml
Imports System.Text

Namespace BusinessObjects
Partial Public Class BusinessObjectBase
    Inherits OverridableBusinessItem

    ''' <summary>
    ''' Imports one or more item table files, adding their rows without replacing existing data.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub ImportAllItems()
        ' The action works on the single current item, so a multiselect call is refused with a
        ' security exception.
        If ActionCallerInfo.IsMultiAction Then
            Throw New BW2GLobal.BW2SecurityException("Not available in multiselect mode")
        End If

        Dim strFiles() As String
        ' The dialog starts in the Exports\Items folder under the application's startup path and
        ' lists only .bw2itemstable files.
        strFiles = Tools.FileDialog.OpenFiles(Application.StartupPath + "\Exports\Items\", "Item Table|*.bw2itemstable")
        ' An empty array means no file was chosen, so the action returns before any script or
        ' transaction is created.
        If UBound(strFiles) = -1 Then Return

        ' Every file is queued into this one script, and the transaction begun here is committed
        ' only when Execute runs, so all chosen files are applied together.
        Dim dbs As New Database.DBScript(Me, True)
        dbs.AddBeginTransaction()
        dbs.AddCommitAllTransactionsOnExecute()

        For Each FileName As String In strFiles


            ' The header must be read in this exact order: an Int32, the object type string, an
            ' Int32 column count, then one name and type string pair per column.
            ' Portal.ImportTable then reads the rest of the same stream.
            Dim fin As New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim br As New IO.BinaryReader(fin)

            Dim version As Integer = br.ReadInt32
            Dim ObjectType As String = br.ReadString

            Dim NumberColumns As Integer = br.ReadInt32
            Dim ColumnInfo As New Hashtable
            For i As Integer = 0 To NumberColumns - 1
                Dim InternalName As String = br.ReadString
                Dim DataType As String = br.ReadString
                ColumnInfo(InternalName) = DataType
            Next

            Dim boinfo As BusinessObjectInfo
            ' The object type string read from the header selects which business object definition
            ' the rows are imported into.
            boinfo = Portal.ConfigurationInfo.BusinessObjectInfos(ObjectType)

            ' Same call as in ImportAndReplaceAllItems, but with both flags False and
            ' ExportDataStyle.None.
            Portal.ImportTable(br, dbs, False, boinfo, False, BusinessObjectInfo.ExportDataStyle.None, Nothing)

            br.Close()
            fin.Close()
        Next

        ' ImportTable can leave a list under "ImportResolveLater" in the script. It is resolved
        ' once, after every file has been read and before the script executes.
        Dim l_lShallNotExistObjects As ArrayList = dbs.Item("ImportResolveLater")
        If l_lShallNotExistObjects IsNot Nothing Then
            ResolveStruct.Resolve(Portal, dbs, l_lShallNotExistObjects)

        End If
        dbs.Execute()
        dbs.Dispose()
    End Sub

    ''' <summary>
    ''' Same flow as ImportAllItems; only the ImportTable call differs, passing True for both flags
    ''' and ExportDataStyle.Synchronize.
    ''' </summary>
    <CallableAction(CallableActionMode.None)>
    Public Sub ImportAndReplaceAllItems()
        If ActionCallerInfo.IsMultiAction Then
            Throw New BW2GLobal.BW2SecurityException("Not available in multiselect mode")
        End If
        Dim strFiles() As String
        strFiles = Tools.FileDialog.OpenFiles(Application.StartupPath + "\Exports\Items\", "Item Table|*.bw2itemstable")
        If UBound(strFiles) = -1 Then Return

        Dim dbs As New Database.DBScript(Me, True)
        dbs.AddBeginTransaction()
        dbs.AddCommitAllTransactionsOnExecute()

        For Each FileName As String In strFiles

            Dim fin As New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim br As New IO.BinaryReader(fin)

            Dim version As Integer = br.ReadInt32
            Dim ObjectType As String = br.ReadString

            Dim NumberColumns As Integer = br.ReadInt32
            Dim ColumnInfo As New Hashtable
            For i As Integer = 0 To NumberColumns - 1
                Dim InternalName As String = br.ReadString
                Dim DataType As String = br.ReadString
                ColumnInfo(InternalName) = DataType
            Next

            Dim boinfo As BusinessObjectInfo
            boinfo = Portal.ConfigurationInfo.BusinessObjectInfos(ObjectType)
            Portal.ImportTable(br, dbs, True, boinfo, True, BusinessObjectInfo.ExportDataStyle.Synchronize, Nothing)

            br.Close()
            fin.Close()
        Next

        Dim l_lShallNotExistObjects As ArrayList = dbs.Item("ImportResolveLater")
        If l_lShallNotExistObjects IsNot Nothing Then
            ResolveStruct.Resolve(Portal, dbs, l_lShallNotExistObjects)

        End If
        dbs.Execute()
        dbs.Dispose()
    End Sub

    ''' <summary>
    ''' Runs only for an item that already has a database ID; a new item (m_ID = 0) queues nothing
    ''' here.
    ''' </summary>
    Protected Friend Overrides Sub OnSaveInternal(ByVal dbs As Database.DBScript, ByVal propertyResolver As Hashtable)
        If m_ID <> 0L Then

            ' When read tracking was on before and TrackReads is now off, all read records for
            ' items of this business object are deleted.
            If m_TrackReadsOld Then

                If Not CBool(Properties("TrackReads").Value) Then
                    dbs.AddSQL("DELETE FROM tbw2ItemsReads WHERE ItemRead_Item_ID IN (SELECT Item_ID FROM tbw2Items WHERE Item_BOID=" & ID & ")")
                End If

            End If


            ' l_tbls holds the tables the object now declares. l_myTbls holds the tables recorded
            ' in the configuration for Item_ID, split on semicolons.
            Dim l_tbls() As String = GetItemTables()
            Dim l_myTbls() As String

            Dim htTblInsert As New Hashtable
            Dim htTblDelete As New Hashtable

            Dim l_BObjectInfo As BusinessObjectInfo = Nothing
            ' If the configuration has no definition for Item_ID, the table comparison and the
            ' cache flag below are both skipped.
            If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(CLng(Properties("Item_ID").Value)) Then
                l_BObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(CLng(Properties("Item_ID").Value))
                If Not l_BObjectInfo Is Nothing Then
                    If l_BObjectInfo.Tables Is Nothing Then
                        ReDim l_myTbls(-1)
                    Else
                        l_myTbls = l_BObjectInfo.Tables.Split(";".ToCharArray)
                    End If
                Else
                    ReDim l_myTbls(-1)
                End If

                'insert magic ####################################################################################
                For i As Integer = 0 To l_tbls.GetUpperBound(0)
                    ' The insert set starts as every current table; the loop below removes the
                    ' ones already recorded. Hashtable.Add throws on a duplicate key, so repeated
                    ' names in either list raise an error.
                    htTblInsert.Add(l_tbls(i), l_tbls(i))
                Next i
                ' After these loops, the insert set holds tables that are new and the delete set
                ' holds tables that were dropped. Example: current {A, B} and recorded {B, C} give
                ' insert {A} and delete {C}.
                For i As Integer = 0 To l_myTbls.GetUpperBound(0)
                    If htTblInsert.ContainsKey(l_myTbls(i)) Then
                        htTblInsert.Remove(l_myTbls(i))
                    End If
                    htTblDelete.Add(l_myTbls(i), l_myTbls(i))
                Next i
                For i As Integer = 0 To l_tbls.GetUpperBound(0)
                    If htTblDelete.ContainsKey(l_tbls(i)) Then
                        htTblDelete.Remove(l_tbls(i))
                    End If
                Next i

                If htTblInsert.Count + htTblDelete.Count > 0 Then

                    Dim l_de As DictionaryEntry
                    Dim l_f As Integer = 0
                    Dim l_deColumns As Integer
                    Dim l_deNames As String

                    ' Empty names, such as the one a trailing semicolon leaves after Split, are
                    ' skipped, as are tables unknown to the configuration.
                    For Each l_de In htTblInsert
                        If CStr(l_de.Value) <> "" Then
                            If Portal.ConfigurationInfo.TableExists(CStr(l_de.Value)) Then
                                ' A table that already has a row for this business object gets no
                                ' insert. Otherwise one row per item of the object is inserted,
                                ' copying Item_ID and Item_BOID into the table's Prefix + "ID" and
                                ' Prefix + "BOID" columns.
                                If CInt(Portal.GetSQLValue("SELECT COUNT(*) FROM " & CStr(l_de.Value) & " WHERE " & Portal.ConfigurationInfo.GetTableInfo(CStr(l_de.Value)).Prefix & "BOID=" & ID)) = 0 Then
                                    dbs.AddSQL("INSERT INTO " & CStr(l_de.Value) & " (" & Portal.ConfigurationInfo.GetTableInfo(CStr(l_de.Value)).Prefix & "ID, " _
                                                         & Portal.ConfigurationInfo.GetTableInfo(CStr(l_de.Value)).Prefix & "BOID ) SELECT " _
                                                         & "Item_ID, Item_BOID FROM tbw2Items WHERE Item_BOID = " _
                                                         & ID)
                                    l_f += 1
                                End If
                            End If
                        End If
                    Next
                    For Each l_de In htTblDelete
                        If CStr(l_de.Value) <> "" Then
                            If Portal.ConfigurationInfo.TableExists(CStr(l_de.Value)) Then
                                ' Removes the dropped table's rows for every item of this business
                                ' object, matching on its Prefix + "ID" column.
                                dbs.AddSQL("DELETE FROM " & CStr(l_de.Value) & " WHERE " & Portal.ConfigurationInfo.GetTableInfo(CStr(l_de.Value)).Prefix & "ID IN (SELECT Item_ID FROM tbw2Items WHERE Item_BOID = " & ID & " )")
                                l_f += 1
                                l_deColumns += 1
                                l_deNames &= CStr(l_de.Value) & ", "

                            End If
                        End If
                    Next
                End If
                '/insert magic #################################################################################################

                If Me.Properties("CacheDefaultFormatLong").HasChanged OrElse Me.Properties("CacheDefaultFormatMedium").HasChanged OrElse Me.Properties("CacheDefaultFormatShort").HasChanged Then
                    ' Any change to the long, medium or short cache format marks this object's ID
                    ' in m_UpdateItemCache.
                    Portal.ConfigurationInfo.BusinessObjectInfos.m_UpdateItemCache(Me.ID) = 1
                End If

            End If


        End If
    End Sub


    ''' <summary>
    ''' A Nothing reason means a full sync. The SQL WHERE input is enabled only when ExportDataStyle
    ''' is not 0, and any error from the host lookup is ignored.
    ''' </summary>
    Protected Overrides Sub OnSyncUIState(ByVal reason As BusinessProperty)
        Try
            If reason Is Nothing OrElse reason.Name = "ExportDataStyle" Then
                Host("InputControlExportSQLWhere").Enabled = (CInt(Properties("ExportDataStyle").Value) <> 0)
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Called while an item is being deleted. If a definition with a caption key exists for ItemID,
    ''' the translation for that key and solution is looked up, and the translation item is queued
    ''' for deletion when its ID is not 0.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ItemID As Long, BOboi As BusinessObjectInfo, DelInfo As DeleteInfo)
        If DelInfo.m_portal.ConfigurationInfo.BusinessObjectInfos.Exists(ItemID) Then
            Dim oi As BusinessObjectInfo = DelInfo.m_portal.ConfigurationInfo.BusinessObjectInfos(ItemID)
            If oi.m_CaptionKey <> "" Then
                Dim l_Tid As Long = 0
                l_Tid = DelInfo.m_portal.Translation(oi.m_CaptionKey, oi.BusinessSolutionGUID).ID

                If l_Tid <> 0 Then
                    DelInfo.DeleteItem(l_Tid, DelInfo.m_portal.GetItemBOID(l_Tid))
                End If
            End If
        End If
    End Sub


    Private Sub CheckCacheFormat(ByVal s As String, ByVal val As String)

    End Sub

    ''' <summary>
    ''' For ExportSQLWhere, Nothing is treated as an empty string. The text is passed through
    ''' ReplaceSQL with the three Export tokens, matched case-insensitively, mapped to empty
    ''' strings, and an exception from it propagates out of validation.
    ''' </summary>
    Protected Overrides Sub OnPropertyValidate(
                                sender As BusinessProperty,
            ByRef NewValue As Object,
            ByRef cancel As Boolean)
        If sender.Name = "ExportSQLWhere" Then
            Dim l_s As String = NewValue

            If l_s Is Nothing Then l_s = ""

            Dim Tokens As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
            Tokens("Export.SolutionGuid") = ""
            Tokens("Export.BusinessObject_SolutionGuid") = ""
            Tokens("Export.BusinessObject_Guid") = ""
            l_s = Portal.Application.StartItem.ReplaceSQL(l_s, True, Tokens, True)

        ElseIf sender.Name.StartsWith("CacheDefaultFormat") Then
            CheckCacheFormat(sender.Name, NewValue)
        End If
        ' The base validation runs for every property, after the specific checks.
        MyBase.OnPropertyValidate(sender, NewValue, cancel)
    End Sub

    ''' <summary>
    ''' WriteToStream writes Name, Source and Dest as length-prefixed strings in that order, so a
    ''' reader must read them in the same order.
    ''' </summary>
    Private Structure StreamPropMove
        Public Name As String
        Public Source As String
        Public Dest As String
        Public Sub WriteToStream(bw As IO.BinaryWriter)
            bw.Write(Name)
            bw.Write(Source)
            bw.Write(Dest)
        End Sub
    End Structure

    ''' <summary>
    ''' Serializes the actions held in m_tbActions into BusinessObjectInfo_ActionsXML. It does
    ''' nothing when that property is missing, Item_ID is 0 or no definition exists, and it logs
    ''' errors instead of throwing them.
    ''' </summary>
    Private Sub UpdateActionsXML()
        Try
            If Not (Properties.Exists("BusinessObjectInfo_ActionsXML")) Then
                Return
            End If
            Dim l_ItemID As Long = Properties("Item_ID").Value
            If l_ItemID = 0 Then
                Return
            End If

            Dim l_boInfo As BusinessObjectInfo = Nothing
            If Portal.ConfigurationInfo.BusinessObjectInfos.Exists(l_ItemID) Then
                l_boInfo = Portal.ConfigurationInfo.BusinessObjectInfos(l_ItemID)
            Else
                Return
            End If

            Dim boActions As New ActionInfos(l_boInfo)
            boActions.ReadFromBytes(m_tbActions.GetBytes())
            Dim l_res As String = ""
            Using sw As New IO.StringWriter()
                Using xw As New Xml.XmlTextWriter(sw)
                    xw.Indentation = 2
                    xw.IndentChar = " "c
                    xw.Formatting = Xml.Formatting.Indented

                    ' The declaration is written raw because a StringWriter reports UTF-16, which
                    ' WriteStartDocument would declare instead of UTF-8.
                    xw.WriteRaw("<?xml version=""1.0"" encoding=""UTF-8"" ?>")
                    xw.WriteStartElement("ActionInfos")
                    Dim l_ec As New ExportContext
                    ' Actions are exported with a Web export context under an ActionInfos root
                    ' element.
                    l_ec.Type = ExportContext.ExportType.Web
                    boActions.ExportActionInfos(xw, l_ec)
                    xw.WriteEndElement()
                    l_res = sw.ToString
                End Using
            End Using

            Properties("BusinessObjectInfo_ActionsXML").ManagedValue = l_res
        Catch ex As Exception
            Portal.Trace.Log(ex, Me)
        End Try
    End Sub


    ''' <summary>
    ''' Looks up the definition by the item's own ID, not by Item_ID as UpdateActionsXML does. There
    ''' is no error handling here, so an exception reaches the caller.
    ''' </summary>
    Private Sub UpdateLayoutXML()
        Dim l_ls As String = BusinessItem.ExportLayoutToXML(Portal.ConfigurationInfo.BusinessObjectInfos(ID).GUID)
        Properties("BusinessObjectInfo_LayoutXML").ManagedValue = l_ls
    End Sub

    Private Sub UpdateBrowseLayoutXML()
        Dim l_ls As String = BusinessItem.ExportBrowseLayoutToXML(Portal.ConfigurationInfo.BusinessObjectInfos(ID).GUID)
        Properties("BusinessObjectInfo_BrowseLayoutXML").ManagedValue = l_ls
    End Sub

    <CallableAction(CallableActionMode.OpenForWrite Or CallableActionMode.Interactive Or CallableActionMode.DisableJobEngine Or CallableActionMode.DisableBatchOpen)>
    Public Sub UpdateXMLFields()
        ' With On Error Resume Next, a failure in one update does not stop the following ones.
        On Error Resume Next

        UpdateActionsXML()
        UpdateLayoutXML()
        UpdateBrowseLayoutXML()
    End Sub

End Class

Partial Friend Class ContentGroupBase
    Inherits OverridableBusinessItem
    ''' <summary>
    ''' The browse layout editor opened by EditBrowseLayout; any previous editor is closed before a
    ''' new one opens.
    ''' </summary>
    Private m_EditLayoutItem As BusinessItem
    Private m_CGInfo As BusinessObjectGroupInfo
    Private m_tbMembers As Tools.Table

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The caption key is forced to "BusinessObjectGroup_" plus the GUID, the same key OnDeleteItem
    ''' builds to find the group's translation.
    ''' </summary>
    Private Sub HandleCreatingEvent() Handles MyBase.Creating
        Dim l_s As String
        l_s = "BusinessObjectGroup_" & GUID
        If CStr(Properties("CaptionKey").Value) <> l_s Then
            Properties("CaptionKey").Value = l_s
        End If
        ' The stream solution GUID is filled from BusinessSolutionGUID only when it is empty at
        ' creation; OnBeforeSave overwrites it on every save.
        If CStr(Properties("Stream_BusinessSolution_Guid").Value) = "" Then
            Properties("Stream_BusinessSolution_Guid").Value = Properties("BusinessSolutionGUID").Value
        End If
    End Sub


    Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
        If e.Name = "Click" Then
            Select Case sender.Name
                Case "ButtonEditBrowseLayout"
            End Select
        End If

    End Sub

    Public WriteOnly Property BrowseStream() As Byte()
        Set(value As Byte())
            Properties("BrowseLayout").Value = value
        End Set
    End Property

    ''' <summary>
    ''' Closes any open editor, creates a browse layout item from a fixed type GUID, points it at
    ''' this group and shows it in edit mode. The reference is kept even when creation returned
    ''' Nothing.
    ''' </summary>
    Public Sub EditBrowseLayout()
        If Not (m_EditLayoutItem Is Nothing) Then
            m_EditLayoutItem.Close()
            m_EditLayoutItem = Nothing
        End If

        Dim bli As BrowseLayoutItem = CreateItem("32524489-9748-40bd-a5f6-bf53585b8cc2", False)

        If m_CGInfo Is Nothing Then
            ' The group info is looked up by Item_Guid on first use and reused by later calls.
            m_CGInfo = Portal.ConfigurationInfo.BusinessObjectGroupInfos(CStr(Properties("Item_Guid").Value))
        End If

        If Not bli Is Nothing Then
            bli.SetBrowseInfo(m_CGInfo, "", "", "", "", False)

            bli.Show()
            bli.Host.SetEditmode(True)
        End If

        m_EditLayoutItem = bli
    End Sub


    Protected Overrides Sub OnBeforeSave(ByRef cancel As Boolean)
            Properties("Stream_BusinessSolution_Guid").Value = Properties("BusinessSolutionGUID").Value
    End Sub

    ''' <summary>
    ''' Builds the member grid table with one row per ID in the group's comma-separated MembersID.
    ''' Example: "12,15" gives rows (12, X) and (15, X), where X is the ID of the member business
    ''' object type. An unsaved group (ID 0) gets an empty table, and any failure is swallowed.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        MyBase.OnLayout()
        Try
            Dim tgMembers As Controls.TreeGrid = Host("TGMembers")
            m_tbMembers = New Tools.Table
            m_tbMembers.Columns.Add("Item_BOID", BW2Global.DataTypeEnum.tLong)
            m_tbMembers.Columns.Add("BusinessObject_BOID", BW2Global.DataTypeEnum.tLong)

            Dim BO_GUID As String = "6757bd16-bb73-4418-96b9-0371e087edee"
            Dim BusinessObjectGroupMember_BO_ID = Portal.ConfigurationInfo.BusinessObjectInfos(BO_GUID).ID

            If ID <> 0 Then
                Dim iids() As String = {}
                Dim MemberID As String = Portal.ConfigurationInfo.BusinessObjectGroupInfos(ID).MembersID
                If MemberID <> "" Then
                    iids = Split(MemberID, ",")
                    m_tbMembers.Rows.Add(iids.Length)
                    For i As Integer = 0 To iids.GetUpperBound(0)
                        m_tbMembers.SetValue(i, "Item_BOID", CLng(iids(i)))
                        m_tbMembers.SetValue(i, "BusinessObject_BOID", BusinessObjectGroupMember_BO_ID)
                    Next
                End If
            End If

            tgMembers.InnerTable = m_tbMembers
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Removes the group's translation by rebuilding the caption key from the group GUID, the same
    ''' way HandleCreatingEvent sets it.
    ''' </summary>
    Public Shared Sub OnDeleteItem(ItemID As Long, BOboi As BusinessObjectInfo, DelInfo As DeleteInfo)
        If DelInfo.m_portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(ItemID) Then
            Dim oi As BusinessObjectGroupInfo = DelInfo.m_portal.ConfigurationInfo.BusinessObjectGroupInfos(ItemID)

            Dim key As String = "BusinessObjectGroup_" + oi.m_GUID
            Dim l_Tid As Long = 0
            l_Tid = DelInfo.m_portal.Translation(key, oi.BusinessSolutionGUID).ID

            If l_Tid <> 0 Then
                DelInfo.DeleteItem(l_Tid, DelInfo.m_portal.GetItemBOID(l_Tid))
            End If
        End If
    End Sub

    <CallableAction(CallableActionMode.OpenForWrite Or CallableActionMode.Interactive Or CallableActionMode.DisableJobEngine)>
    Public Sub UpdateXMLFields()
        ' Only the browse layout XML is refreshed here, and errors are ignored.
        On Error Resume Next

        UpdateBrowseLayoutXML()
    End Sub
End Class

''' <summary>
''' Dialog that lets the user move configured table names, plus an overview entry, from an available
''' list to an added list. It reports OK through the Button property.
''' </summary>
Public Class CreateBusinessObjectWizard
    Inherits BusinessItem
    Private m_ListAvailable As Tools.ListItems
    Private m_ListAdded As Tools.ListItems

    Protected Overrides Sub OnCreate()
        ' Button starts at 0 and becomes 1 only when OK is clicked, so a caller can tell OK from
        ' Cancel after the dialog hides.
        Properties.Add("Button", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, True, PropertyInfo.ContentType.ctNormal, 0)


        Application.Hourglass()
        Try
            ' The configuration is refilled before table names are read, so the list reflects the
            ' current tables.
            Portal.ConfigurationInfo.Fill()
            Dim ss() As String = Portal.ConfigurationInfo.GetTableNames()

            Array.Sort(ss)

            Dim itemCaption As String = Me.GetCaptionByKey("overview")

            m_ListAvailable = New Tools.ListItems(False)

            ' The first entry has an empty key and shows the "overview" caption in brackets.
            m_ListAvailable.Add("", "[" & itemCaption & "]")

            For i As Integer = 0 To ss.GetUpperBound(0)
                ' tbw2items is left out, with the name compared case-insensitively.
                If String.Equals(ss(i), "tbw2items", StringComparison.InvariantCultureIgnoreCase) = False Then
                    m_ListAvailable.Add(ss(i), ss(i))
                End If
            Next

            m_ListAvailable.Type = Tools.ListItems.ListItemsType.MultiSelect

            m_ListAdded = New Tools.ListItems(False)
            m_ListAdded.Type = Tools.ListItems.ListItemsType.MultiSelect

        Catch ex As Exception
            Throw New BW2GLobal.BW2Exception(ex.Message + Environment.NewLine + ex.StackTrace, ex)
        Finally
            ' The hourglass is ended whether filling succeeded or threw.
            Application.EndHourglass()
        End Try
    End Sub

    ''' <summary>
    ''' Binds the lists built in OnCreate to the host's list controls, so OnCreate must run first.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        CType(Host("ListAvailable"), Tools.List).Value = m_ListAvailable
        CType(Host("ListAdded"), Tools.List).Value = m_ListAdded
    End Sub

    ''' <summary>
    ''' Makes the new key unique against both captions and keys by appending " (n)". Example: adding
    ''' "A" twice gives "A", then "A (1)". Adding the empty overview key twice gives key "" with
    ''' caption "[overview]", then key " (1)" with caption "[overview] (1)".
    ''' </summary>
    Private Sub AddToAdded(s As String)
        Dim ss As String = s
        Dim i As Integer

        While m_ListAdded.CaptionExists(ss) OrElse m_ListAdded.KeyExists(ss)
            i += 1
            ss = s & " (" & i & ")"
        End While
        If s = "" Then
            Dim cap As String = Me.GetCaptionByKey("overview")
            If i = 0 Then
                m_ListAdded.Add(ss, "[" & cap & "]")
            Else
                m_ListAdded.Add(ss, "[" & cap & "] (" & i & ")")
            End If
        Else
            m_ListAdded.Add(ss, ss)
        End If
    End Sub

    Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
        Select Case sender.Name
            Case "ButtonAdd"
                If e.Name = "Click" Then

                    ' Selected entries are copied and then deselected, but they stay in the
                    ' available list, so they can be added again under a numbered name.
                    For i As Integer = 0 To m_ListAvailable.Count - 1
                        If m_ListAvailable(i).Selected Then
                            AddToAdded(CStr(m_ListAvailable(i).Key))
                            m_ListAvailable(i).Selected = False
                        End If
                    Next
                    m_ListAdded.Sort()

                    Host("ListAdded").Refresh()
                    Host("ListAvailable").Refresh()
                End If
            Case "ButtonRemove"
                If e.Name = "Click" Then
                    ' The loop runs backwards so that removing an entry does not shift the indexes
                    ' still to be visited.
                    For i As Integer = m_ListAdded.Count - 1 To 0 Step -1
                        If m_ListAdded(i).Selected Then
                            m_ListAdded.Remove(i)
                        End If
                    Next
                    Host("ListAdded").Refresh()
                End If
            Case "ButtonOK"
                If e.Name = "Click" Then
                    Properties("Button").Value = 1
                    ' The dialog is hidden rather than closed, so the caller can still read Button
                    ' and GetSelected.
                    Me.Hide()
                End If
            Case "ButtonCancel"
                If e.Name = "Click" Then
                    Me.Hide()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Returns the same list object the dialog edits, not a copy.
    ''' </summary>
    Public Function GetSelected() As Tools.ListItems
        Return m_ListAdded
    End Function

End Class

End Namespace
