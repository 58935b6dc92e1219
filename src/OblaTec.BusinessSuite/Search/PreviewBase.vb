Option Explicit On

Imports System.Globalization
Imports System.Text
Imports System.Web
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Forms
Imports System.Linq

Namespace Search

  ''' <summary>
  ''' Preview pane base class. It follows row selection in tree grids on the same host and loads the
  ''' selected item's data, related items and attachments through asynchronous SQL queries. It
  ''' renders the result as HTML into the details viewer, and also into a separate title viewer when
  ''' the layout has one. Subclasses supply the SQL, template, title and body HTML and toolbar
  ''' buttons through the overridable members.
  ''' </summary>
  Public Class PreviewBase
    Inherits BusinessSuiteBase
    Implements IRichContentItem

    ''' <summary>
    ''' Names of the two runtime string properties registered in OnCreate. OnLayout and the toolbar
    ''' lookup find the HTML viewer controls bound to them through these names.
    ''' </summary>
    Protected Const HtmlDetailsPropertyName As String = "Runtime_HTML"
    Protected Const HtmlTitlePropertyName As String = "Runtime_HTMLTitle"
    ''' <summary>
    ''' Bounds used when the title viewer is fitted to its content after each load. For example, a
    ''' content height of 250 is clamped to 180 and one of 12 becomes 20.
    ''' </summary>
    Protected Const HtmlTitleMaxHeight As Integer = 180   'maximal heigth of the title control
    Protected Const HtmlTitleMinHeight As Integer = 20    'minimum heigth of the title control

    ''' <summary>
    ''' When False, the timer tick does not issue the attachment query, and the attachments menu
    ''' keeps the disabled state set before the queries.
    ''' </summary>
    Private m_ShowAttachments As Boolean = True
    ''' <summary>
    ''' Id of the currently selected item, where 0 means nothing is selected. It also serves as the
    ''' request id of the main-table query, which is how AsyncDataAvailable tells that result apart
    ''' from the -2 and -3 requests.
    ''' </summary>
    Protected m_id As Long
    ''' <summary>
    ''' Id passed to GetEmbeddedPictures when images of the details property are requested. It is
    ''' set from GetEmbeddedContentId on each main-table result.
    ''' </summary>
    Protected m_EmbeddedContentId As Long
    ''' <summary>
    ''' Business object id of the selected row. It is stored with the item id in the pending-read
    ''' list and decides in PerformItemRead whether reads are tracked.
    ''' </summary>
    Protected m_boid As Long
    ''' <summary>
    ''' Rows of related items from the -2 request, read by AppendAdditionalRelations. Set to Nothing
    ''' when a request fails.
    ''' </summary>
    Protected m_tabItemsAdditionalRelations As Tools.Table
    ''' <summary>
    ''' One-shot timer. When it elapses, the current item is queued as read. Its interval comes from
    ''' a registry entry in RememberItemRead.
    ''' </summary>
    Private WithEvents m_timerItemRead As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Debounce timer. Each selection or server update restarts it, so only the last change within
    ''' the interval triggers the queries.
    ''' </summary>
    Private WithEvents m_timerSelection As New System.Windows.Forms.Timer
    ''' <summary>
    ''' Receives every query result of a selection. Results are dispatched by the request id passed
    ''' as customObject.
    ''' </summary>
    Private WithEvents m_asyncHTMLRequest As New AsyncGetTableConsumer

    ''' <summary>
    ''' Subclasses return False to leave the private-document restriction template out of the
    ''' attachment query.
    ''' </summary>
    Protected Overridable ReadOnly Property CheckAttachmentSecurity As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Stores a portal for event binding. OnLayout later overwrites it with the host's portal.
    ''' </summary>
    Public Sub InitPortal(portal As Portal)
      Me.m_Portal = portal
    End Sub

    ''' <summary>
    ''' Held WithEvents so ItemReadChanged can stop a pending read timer. It is set to Nothing on
    ''' close and dispose, so no portal events are handled afterwards.
    ''' </summary>
    Protected WithEvents m_Portal As Portal
    Protected WithEvents m_TitleControl As Nortavex.Controls.HTMLViewerControl
    Protected WithEvents m_DetailsControl As Nortavex.Controls.HTMLViewerControl
    ''' <summary>
    ''' Index of the toolbar cell that is rebuilt on each load. It stays -1 until OnLayout creates
    ''' the cell, and UpdatePreviewToolBar then skips clearing it.
    ''' </summary>
    Private m_PreviewCell As Integer = -1

    ''' <summary>
    ''' Baseline that m_MaxColsCount is reset to before each render. A value of 2 fits one caption
    ''' cell plus one value cell as written by HtmlAppendProperty.
    ''' </summary>
    Private m_DefaultMaxColsCount As Integer = 2  'Maximum number of (nca/text/value) columns including spacers to the right
    ''' <summary>
    ''' Column count that ReplaceMaxColsCount puts into the placeholders for the current render.
    ''' GetMaxColsCount raises it when the template has propdate or proplist lines.
    ''' </summary>
    Private m_MaxColsCount As Integer = 2

    ''' <summary>
    ''' Set when the item is reloaded because of a server update, so that reload does not restart
    ''' the read timer. Cleared when the selection moves to another id or the grid becomes empty.
    ''' </summary>
    Private m_NoItemRead As Boolean = False
    ''' <summary>
    ''' Subclasses set this to turn off automatic read marking.
    ''' </summary>
    Protected m_IgnoreItemRead As Boolean = False
    ''' <summary>
    ''' Items waiting to be marked read, keyed by item id with the business object id as value. The
    ''' read timer fills it and PerformItemRead drains it. Every access is guarded by SyncLock on
    ''' the dictionary itself.
    ''' </summary>
    Private m_ItemReadIDs As Dictionary(Of Long, Long) = New Dictionary(Of Long, Long)

    ''' <summary>
    ''' Name of the host control whose layout OnExportLayout writes for web export.
    ''' </summary>
    Protected m_TGSearchResultName As String = "TreeGridSearchResult"

    Public Event PropertyNeedsData As IRichContentItem.PropertyNeedsDataEventHandler Implements IRichContentItem.PropertyNeedsData

    ''' <summary>
    ''' Chooses between two-viewer mode (title plus details) and single-viewer mode. Layout,
    ''' rendering, printing and copying all branch on it.
    ''' </summary>
    Protected ReadOnly Property HasTitleControl As Boolean
      Get
        Return m_TitleControl IsNot Nothing
      End Get
    End Property
    ''' <summary>
    ''' Returns the toolbar of the title viewer wrapper when one exists, otherwise that of the
    ''' details viewer. In the two-viewer case OnLayout hides the details toolbar, so only one
    ''' toolbar carries the buttons.
    ''' </summary>
    Protected ReadOnly Property PreviewToolbar As ToolBar
      Get
        If HasTitleControl Then
          Return DirectCast(Properties(HtmlTitlePropertyName).FindControl(), WindowsWrapperControl).ToolBar
        Else
          Return DirectCast(Properties(HtmlDetailsPropertyName).FindControl(), WindowsWrapperControl).ToolBar
        End If
      End Get
    End Property

    ''' <summary>
    ''' Registers both HTML properties and the attachments drop-down menu. The menu starts with the
    ''' "NoDocuments" caption key and is refilled when the attachments query answers.
    ''' </summary>
    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()

      Properties.Add(HtmlDetailsPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)
      Properties.Add(HtmlTitlePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString, True, PropertyInfo.ContentType.ctNormal, 0)

      Dim mi As MenuItem = Me.Menus.Add("CurrentAttachments", "NoDocuments", "attachment", "")
      mi.AllowDropDown = True
      mi.AutoSize = True
    End Sub

    Protected Overrides Sub OnDispose()
      ' Resume Next lets the remaining disposals run even if an earlier one throws.
      On Error Resume Next
      m_Portal = Nothing
      m_asyncHTMLRequest.Dispose()
      m_asyncHTMLRequest = Nothing
      m_timerItemRead.Dispose()
      m_timerItemRead = Nothing
      m_timerSelection.Dispose()
      m_timerSelection = Nothing

      MyBase.OnDispose()
    End Sub


    ''' <summary>
    ''' Runs only when the close is not cancelled. It stops the read timer so an item whose delay
    ''' has not elapsed is not queued, then marks the already queued items while the portal is still
    ''' set.
    ''' </summary>
    Protected Overrides Sub OnClose(ByRef cancel As Boolean)
      MyBase.OnClose(cancel)
      If Not (cancel) Then
        m_timerItemRead.Stop()
        PerformItemRead()
        m_Portal = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Binds the portal and viewer controls, then builds the toolbar as three cells: standard
    ''' buttons, an empty separator, and the dynamic cell whose index is kept in m_PreviewCell.
    ''' Failures inside the Try are swallowed, but the splitter minimum of 300 is still applied.
    ''' </summary>
    Protected Overrides Sub OnLayout()
      MyBase.OnLayout()

      m_Portal = Me.Portal 'bind the REAL BW2Client portal (the prior portal property is not bound)
      m_TitleControl = DirectCast(Properties(HtmlTitlePropertyName).FindControl(), Nortavex.Controls.HTMLViewerControl)
      m_DetailsControl = DirectCast(Properties(HtmlDetailsPropertyName).FindControl(), Nortavex.Controls.HTMLViewerControl)
      Try
        ' In two-viewer mode the details toolbar is hidden, and PreviewToolbar then resolves to
        ' the title toolbar.
        If HasTitleControl Then
          DirectCast(m_DetailsControl, WindowsWrapperControl).ToolBar.Visible = False
        End If

        PreviewToolbar.Visible = True
        Dim cell As Integer = PreviewToolbar.AddCell(False)
        OnFillStandardPreviewToolbar(PreviewToolbar, cell)

        'Insert empty separator
        PreviewToolbar.AddCell(False)

        'Insert a new cell to fill it dynamically
        cell = PreviewToolbar.AddCell(False)
        m_PreviewCell = cell
        OnFillPreviewToolbar(PreviewToolbar, cell)

      Catch
      End Try
      MyBase.Host.SetSplitterMinHeight(300)
    End Sub

    ''' <summary>
    ''' A server-side update of the shown item reloads it after 50 ms. m_NoItemRead keeps this
    ''' reload from arming a new read timer.
    ''' </summary>
    Protected Overrides Sub OnServerEventItemUpdated(ItemID As Long, boi As BusinessObjectInfo)
      If ItemID = m_id Then
        m_NoItemRead = True
        m_timerSelection.Stop()
        m_timerSelection.Interval = 50  'important otherwise the caption will not be updated reliably, e.g. when marking an item as read
        m_timerSelection.Start()
      End If
    End Sub

    ''' <summary>
    ''' Dispatches async results by request id. -2 is the related-items table, -3 the attachments,
    ''' and the current m_id the main table that is rendered. A result with any other id, such as a
    ''' late one for an item no longer selected, is ignored.
    ''' </summary>
    Private Sub m_asyncHTMLRequest_AsyncDataAvailable(AsyncGetTableProvider As AsyncGetTableProvider, AsyncGetTableConsumer As AsyncGetTableConsumer, customObject As Object, table As Tools.Table) Handles m_asyncHTMLRequest.AsyncDataAvailable
      ' Results that arrive after the pane has closed are dropped.
      If IsClosed Then Return

      If CLng(customObject) = -2 Then
        'special case 2: Multiple additional relations
        m_tabItemsAdditionalRelations = table

      ElseIf CLng(customObject) = -3 Then
        'special case 3: Attachments
        Menus("CurrentAttachments").Clear()
        Dim i As Integer
        For i = 0 To table.RowCount - 1
          Dim DocTypeExt As String = CStr(table.GetValue(i, "Document_Type"))
          Dim iconKey As String = DocTypeExt
          If Not Portal.Images.Exists(iconKey) Then iconKey = ".unknown"
          Dim FileSizeCaption As String = TextConverter.FormatFileSize(CInt(table.GetValue(i, "Document_Size")), 0)
          Menus("CurrentAttachments").Add("OpenAttachment:" & CStr(CLng(table.GetValue(i, "Document_ID"))) & ":" & CStr(CLng(table.GetValue(i, "Document_BOID"))), CStr(table.GetValue(i, "Document_Name")) & DocTypeExt & " (" & FileSizeCaption & ")", iconKey, "")
        Next
        ' Two rows, for example, give "(2) " followed by the caption for key "Documents". The menu
        ' is enabled only when there are rows, and the attachment HTML helpers check exactly that
        ' flag.
        Dim count As Integer = table.RowCount
        If count = 0 Then
          Menus("CurrentAttachments").CurrentCaption = GetCaptionByKey("NoDocuments")
        Else
          Menus("CurrentAttachments").CurrentCaption = "(" & count & ") " & GetCaptionByKey("Documents")
        End If
        Menus("CurrentAttachments").Enabled = (count > 0)

      ElseIf m_id = CLng(customObject) Then
        'special case 1: the main table
        UpdatePreviewToolBar(table)

        ' Taken from each main table so GetEmbeddedImages serves pictures of the item now shown.
        m_EmbeddedContentId = GetEmbeddedContentId(table)

        ' Reset before each render so a wider column count from an earlier template does not carry
        ' over.
        m_MaxColsCount = m_DefaultMaxColsCount
        ' Two-viewer mode: the title HTML gets its own table and document, and the body HTML goes
        ' into the details property without placeholder replacement.
        If HasTitleControl Then
          Dim buf As StringBuilder = New StringBuilder()
          buf.Append("<html><body>")
          HtmlAppendTableStart(buf)
          buf.Append(GetTitleHTML(table))
          HtmlAppendTableEnd(buf)
          buf.Append("</body></html>")
          Dim titleHTML As String = buf.ToString
          ' Placeholders are replaced only after the whole title is built, because the column
          ' count is final only then.
          titleHTML = ReplaceMaxColsCount(titleHTML)
          Properties(HtmlTitlePropertyName).ManagedValue = titleHTML
          Properties(HtmlDetailsPropertyName).ManagedValue = GetBodyHTML(table, New StringBuilder())
        Else
          Dim previewHTML As String = ""
          Dim defaultPreviewHTML As String = ""

          ' Single-viewer mode: without a template, GetDefaultPreviewHTML renders the whole page,
          ' otherwise the template lines drive OnGetPreviewHTML.
          Dim configTemplate As String = GetPreviewHTMLTemplate()
          If configTemplate = "" Then
            defaultPreviewHTML = GetDefaultPreviewHTML(table)
          Else
            'It is multiline, get the individual lines
            Dim config() As String = Split(Replace(Replace(configTemplate, vbCrLf, vbLf), vbCr, vbLf), vbLf)

            ' Case-insensitive search anywhere in the template. Only these two line kinds can need
            ' more than the default two columns.
            If InStr(configTemplate, "propdate:", CompareMethod.Text) > 0 OrElse InStr(configTemplate, "proplist:", CompareMethod.Text) > 0 Then
              m_MaxColsCount = GetMaxColsCount(config)
            End If

            previewHTML = OnGetPreviewHTML(config, table)
            previewHTML = ReplaceMaxColsCount(previewHTML)

            ' Inline image data collected after the table starts at this marker. It is moved
            ' behind the closing body tag so only the visible HTML sits inside the body.
            Dim idx = previewHTML.IndexOf("<!------BW2HTMLInlineImage: ")
            If idx >= 0 Then
              defaultPreviewHTML = "<html><body>" & previewHTML.Substring(0, idx) & "</body></html>" & previewHTML.Substring(idx)
            Else
              defaultPreviewHTML = "<html><body>" & previewHTML & "</body></html>"
            End If
          End If
          Properties(HtmlDetailsPropertyName).ManagedValue = defaultPreviewHTML
        End If

        ' The read timer is armed only after the main table has been rendered, so the delay counts
        ' from when the content is shown.
        RememberItemRead()
      End If

    End Sub

    ''' <summary>
    ''' Fits the title viewer to its content and shifts the details viewer by the same amount so the
    ''' two stay adjacent. For example, a desired height of 180 and a current one of 100 give a
    ''' shift of 80. The title grows to 180, and the details viewer loses 80 in height and moves 80
    ''' down. A negative shift shrinks the title and enlarges the details.
    ''' </summary>
    Private Sub m_TitleControl_DocumentCompleted(sender As Object, args As EventArgs) Handles m_TitleControl.DocumentCompleted
      Try
        Dim detailsControl As WindowsWrapperControl = DirectCast(Properties(HtmlDetailsPropertyName).FindControl(), WindowsWrapperControl)

        Dim wb As System.Windows.Forms.WebBrowser = DirectCast(DirectCast(m_TitleControl, WindowsWrapperControl).InnerControl, System.Windows.Forms.WebBrowser)

        'determine desired height of title
        Dim ScrollHeight = wb.Document.Body.ScrollRectangle.Height + wb.Margin.Vertical + System.Windows.Forms.SystemInformation.HorizontalScrollBarHeight
        ' Clamps the desired height to the range 20..180.
        ScrollHeight = Math.Max(Math.Min(ScrollHeight, HtmlTitleMaxHeight), HtmlTitleMinHeight)

        'resize controls
        Dim ShiftSize = ScrollHeight - m_TitleControl.Size.Height
        If ShiftSize <> 0 Then
          m_TitleControl.Size = New System.Drawing.Size(m_TitleControl.Size.Width, ScrollHeight)
          detailsControl.Size = New System.Drawing.Size(detailsControl.Size.Width, detailsControl.Size.Height - ShiftSize)
          detailsControl.Position = New System.Drawing.Point(detailsControl.Position.X, detailsControl.Position.Y + ShiftSize)
        End If

      Catch ex As Exception      ' the title may be rearranged to several tables and scrollrectangle would later only give the first table.
        Portal.Trace.Log(ex, "Failed to resize html viewer controls to update title size", Me)
      End Try
    End Sub

    ''' <summary>
    ''' On failure the details page is blanked and the related-items table dropped, so a later
    ''' render does not list relations of an earlier item.
    ''' </summary>
    Private Sub m_asyncHTMLRequest_AsyncDataRequestFailed(AsyncGetTableProvider As AsyncGetTableProvider, AsyncGetTableConsumer As AsyncGetTableConsumer, customObject As Object, ex As Exception, ByRef retry As Boolean) Handles m_asyncHTMLRequest.AsyncDataRequestFailed
      If Not IsClosed Then
        'Generate an empty html page
        Properties(HtmlDetailsPropertyName).Value = ""
      End If

      m_tabItemsAdditionalRelations = Nothing
    End Sub

    ''' <summary>
    ''' Runs once per debounced selection. It flushes queued reads, disables the attachments menu,
    ''' and requests up to three tables in one call, each SQL paired with its id in the parallel ids
    ''' array. With no selection it blanks the details view instead.
    ''' </summary>
    Private Sub m_timerSelection_Tick(sender As Object, e As EventArgs) Handles m_timerSelection.Tick
      Try
        m_timerSelection.Stop

        If IsClosed Then Return

        If m_id <> 0 Then

          'perform item read
          PerformItemRead()

          ' Keeps the previous item's attachments out of the preview until the new attachments
          ' query has answered.
          Menus("CurrentAttachments").Enabled = False

          Dim sqlTemplates As New ArrayList
          Dim reqIds As New ArrayList
          sqlTemplates.Add("SELECT ItemAdditionalRelation_Related_Item_ID, Item_BOID AS ItemAdditionalRelation_Related_Item_BOID FROM terpItemsAdditionalRelations INNER JOIN tbw2Items ON Item_ID=ItemAdditionalRelation_Related_Item_ID WHERE ItemAdditionalRelation_Item_ID=" & m_id)
          reqIds.Add(-2)
          If m_ShowAttachments Then
            Dim sql As String = "SELECT Document_ID, Document_BOID, Document_Name, Document_Type, Document_Size FROM terpDocuments WHERE Document_ID IN (SELECT DocumentLink_Document_ID FROM terpDocumentsLinks WHERE DocumentLink_Item_ID=" & m_id & ") AND Document_RecycleBin=0 AND Document_IsInline = 0"
            ' The bracketed template is left in the SQL text and expanded by ReplaceSQL below.
            If CheckAttachmentSecurity Then sql &= " AND [{SQLTemplate.Documents.WhereHidePrivate}]"
            sqlTemplates.Add(sql)
            reqIds.Add(-3)
          End If

          ' The main query is added last, and its request id is the item id itself.
          sqlTemplates.Add(GetPreviewTableSQL)
          reqIds.Add(m_id)

          ' Parameter names match case-insensitively, and Item_ID is available to placeholders in
          ' all templates.
          Dim params As IDictionary = New Dictionary(Of String, Object)(StringComparer.InvariantCultureIgnoreCase)
          params("Item_ID") = m_id

          Dim sqls(sqlTemplates.Count - 1) As String
          For i As Integer = 0 To sqls.GetUpperBound(0)
            ' The templates are expanded in the same order as reqIds, so sqls(i) pairs with
            ' ids(i).
            sqls(i) = ReplaceSQL(CStr(sqlTemplates(i)), True, params, True)
          Next
          Dim ids As Object() = reqIds.ToArray()
          Portal.AsyncGetTableProvider.GetTables(m_asyncHTMLRequest, sqls, ids, Nothing)
        Else
          If Not IsClosed Then
            Properties(HtmlDetailsPropertyName).Value = ""
          End If
        End If

      Catch
      End Try
    End Sub

    ''' <summary>
    ''' When the configured delay elapses while the item is still shown, the item is queued once,
    ''' since duplicates are ignored. The actual marking happens later in PerformItemRead.
    ''' </summary>
    Private Sub m_timerItemRead_Tick(sender As Object, e As EventArgs) Handles m_timerItemRead.Tick
      Try
        m_timerItemRead.Stop()

        If IsClosed Then Return

        SyncLock m_ItemReadIDs
          If Not (m_ItemReadIDs.ContainsKey(m_id)) Then
            m_ItemReadIDs.Add(m_id, m_boid)
          End If
        End SyncLock

      Catch
        'It's not worth to disturb execution on error
      End Try
    End Sub

    ''' <summary>
    ''' If the read state of the shown item changes elsewhere, the pending timer is stopped so the
    ''' item is not queued again.
    ''' </summary>
    Private Sub m_Portal_ItemReadChanged(ID As Long) Handles m_Portal.ItemReadChanged
      If m_id = ID AndAlso m_timerItemRead IsNot Nothing Then
        m_timerItemRead.Stop()
      End If
    End Sub

    ''' <summary>
    ''' Arms the read timer for the current item. It does not arm it when the load came from a
    ''' server update, the registry delay is empty or 0, the subclass disables reads, or a
    ''' read-state filter is active. For example, a registry value of "5" gives a 5000 ms interval.
    ''' A non-numeric value makes CInt throw, which is swallowed and leaves the timer stopped.
    ''' </summary>
    Private Sub RememberItemRead()
      m_timerItemRead.Stop()

      'Check REGISTRY setting whether we need to do anything. Default = do not store read information
      If Not (m_NoItemRead) Then
        'not done, when updated from server

        Dim readtimeSec = MyBase.Portal.RegistryEntry("6c1978b1-100b-4b47-8047-4e43b38ba7bb")

        Try
          If "" = readtimeSec OrElse 0 = CInt(readtimeSec) Then
            Return   'forget about it
          End If

          If m_IgnoreItemRead Then Return

          If IgnoreItemRead() Then Return

          m_timerItemRead.Interval = CInt(readtimeSec) * 1000

          m_timerItemRead.Start()

        Catch
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Takes a copy of the queue under the lock and clears it, so the portal calls run outside the
    ''' lock. An item is skipped only when its business object id is known and that type does not
    ''' track reads. Items with boid 0 or an unknown type are marked. An exception ends the batch,
    ''' and the unmarked rest is not queued again.
    ''' </summary>
    Private Sub PerformItemRead()
      'Get the list of items to be marked as read
      Dim PerformReads As Dictionary(Of Long, Long) = Nothing

      SyncLock m_ItemReadIDs
        If (m_ItemReadIDs.Count > 0) Then
          PerformReads = New Dictionary(Of Long, Long)(m_ItemReadIDs)
          m_ItemReadIDs.Clear()
        End If
      End SyncLock

      If PerformReads IsNot Nothing Then
        Try
          For Each ID As KeyValuePair(Of Long, Long) In PerformReads
            'Zum Markieren des Items als gelesen
            Dim boid As Long = ID.Value
            If boid <> 0 AndAlso Portal.ConfigurationInfo.BusinessObjectInfos.Exists(boid) Then
              If Not (Portal.ConfigurationInfo.BusinessObjectInfos.Item(boid).TrackReads) Then
                Continue For 'forget about it
              End If
            End If

            Portal.IsItemRead(ID.Key) = True
          Next
        Catch
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Hook for subclasses to put fixed buttons into the standard cell once during layout.
    ''' </summary>
    Protected Overridable Sub OnFillStandardPreviewToolbar(TB As ToolBar, cell As Integer)

    End Sub

    ''' <summary>
    ''' Hook called once during layout without a table, and again for each main-table result with
    ''' the table, after the dynamic cell has been cleared.
    ''' </summary>
    Protected Overridable Sub OnFillPreviewToolbar(TB As ToolBar, cell As Integer, Optional table As Tools.Table = Nothing)

    End Sub

    ''' <summary>
    ''' Clears the dynamic cell and lets the subclass refill it. The toolbar is refreshed only when
    ''' a table was given.
    ''' </summary>
    Private Sub UpdatePreviewToolBar(table As Tools.Table)
      Try
        'Remove all items from the dynamic cell so far
        If m_PreviewCell >= 0 Then
          PreviewToolbar.Cell(m_PreviewCell).Clear()
        End If

        OnFillPreviewToolbar(PreviewToolbar, m_PreviewCell, table)

        If table Is Nothing Then Return

        PreviewToolbar.Refresh()
      Catch
      End Try
    End Sub

    ''' <summary>
    ''' Attachment keys are split into document id and boid. A left click opens the attachment item,
    ''' opens a copy of its document and closes the item again. Other buttons do nothing for
    ''' attachment keys and do not reach the base handler. With no selection (m_id 0), every key
    ''' goes to the base handler.
    ''' </summary>
    Protected Overrides Sub OnMenuItemClick(Key As String, button As Windows.Forms.MouseButtons)
      If m_id <> 0 Then
        If Key.StartsWith("OpenAttachment:") Then
          If button = System.Windows.Forms.MouseButtons.Left Then
            Dim boks() As String = Split(Key, ":")
            Dim attachmentItem As AttachmentItem = DirectCast(OpenItem(CLng(boks(1)), CLng(boks(2)), OpenStyle.Normal), AttachmentItem)
            attachmentItem.OpenDocumentCopy()
            attachmentItem.BusinessItem.Close()
          End If
          Return
        ElseIf Key = "OpenItem" Then
          OpenItem(Me.m_id, OpenStyle.Normal, Nothing).Show()
          Return
        End If
      End If
      MyBase.OnMenuItemClick(Key, button)
    End Sub

    Public ReadOnly Property SelectedItemID As Long
      Get
        Return m_id
      End Get
    End Property

    ''' <summary>
    ''' Only tree grids whose names do not start with "_" drive the preview. SelectRow records the
    ''' id and boid and restarts the 100 ms debounce. A refresh that leaves zero rows clears the
    ''' selection and the details view.
    ''' </summary>
    Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
      MyBase.OnControlEvent(sender, e)

      If TypeOf sender Is TreeGrid AndAlso Not sender.Name.StartsWith("_") Then ' *** Hack: underscore prefix is used to identify controls
        If e.Name = "SelectRow" Then
          Dim NewID As Long = DirectCast(sender, TreeGrid).SelectedItemID
          Dim NewBOID As Long = DirectCast(sender, TreeGrid).SelectedItemBOID
          ' m_NoItemRead is cleared only when the id changes, so a server-triggered reload of the
          ' same item does not arm the read timer.
          If m_id <> NewID Then m_NoItemRead = False
          m_id = NewID
          m_boid = NewBOID
          m_timerSelection.Stop()
          m_timerSelection.Interval = 100
          m_timerSelection.Start()
        ElseIf e.Name = "RefreshingData" Then
          Dim args As TreeGrid.RefreshingData = DirectCast(e, TreeGrid.RefreshingData)
          If args.Table.RowCount = 0 Then
            m_id = 0
            m_NoItemRead = False
            Properties(HtmlDetailsPropertyName).ManagedValue = ""
          End If
        End If
      End If
    End Sub

    ''' <summary>
    ''' Title rows for two-viewer mode, placed inside the table built in AsyncDataAvailable. They
    ''' may use the [{MaxColsCount}] placeholders, which are replaced afterwards.
    ''' </summary>
    Protected Overridable Function GetTitleHTML(table As Tools.Table) As String
      Return ""
    End Function

    ''' <summary>
    ''' Details HTML for two-viewer mode, assigned as returned. imgSB is a buffer for split-off
    ''' inline images.
    ''' </summary>
    Protected Overridable Function GetBodyHTML(table As Tools.Table, imgSB As System.Text.StringBuilder) As String
      Return ""
    End Function

    Public Overridable Sub GetProperiesHTML(buf As StringBuilder, table As Tools.Table)

    End Sub

    ''' <summary>
    ''' Append the given property as date if the property and its date value are not empty to the given html string.
    ''' </summary>
    ''' <param name="buf">the string - maybe it will be extended</param>
    ''' <param name="table">contains the data</param>
    ''' <param name="pname">the property name of the property to be added</param>
    ''' <param name="datepname">the property name of the date value of the property</param>
    ''' <param name="suppressIf">suppresses the given property if the property value matches</param>
    ''' <returns>true if the property has a value and was added to the html; else false</returns>
    Public Function AppendPropDate(buf As StringBuilder, table As Tools.Table, pname As String, datepname As String, Optional suppressIf As String = Nothing) As Boolean
      Try
        ' Both values use the same suppressIf list. A name text "A" and a date text "D" give "A -
        ' D", and if only one is non-empty that one stands alone. The row caption key is pname. A
        ' thrown exception is logged and the function returns False.
        Dim nameValue As String = Me.GetPropertyDisplayValue(table, pname, suppressIf)
        Dim dateValue As String = Me.GetPropertyDisplayValue(table, datepname, suppressIf)

        Dim text As String = nameValue

        If nameValue <> "" AndAlso dateValue <> "" Then
          text = text & " - "
        End If

        If dateValue <> "" Then
          text = text & dateValue
        End If

        If text <> "" Then
          Me.HtmlAppendProperty(buf, MyBase.GetCaptionByKey(pname), text)
        End If

        Return (text <> "")
      Catch ex As Exception
        MyBase.Portal.Trace.Log(ex, "AppendPropDate(" & pname & ")", Me)
      End Try
    End Function

    ''' <summary>
    ''' Writes one table row with a caption/value cell pair per colon-separated property name, where
    ''' the last value cell spans the leftover columns. For example, with m_MaxColsCount 6 and
    ''' "a:b", totalColSpan is 4 and the last cell gets colspan 6-4+1 = 3. When totalColSpan equals
    ''' the count, colspan stays 1. Empty values are suppressed, dropping their pair.
    ''' </summary>
    Public Function AppendPropList(buf As StringBuilder, table As Tools.Table, Line As String) As Boolean
      Try
        Dim config As String() = Split(Line, ":")

        Dim count As Integer = config.GetUpperBound(0)
        If count >= 0 Then
          buf.Append("<tr style=""vertical-align:top;"">")

          Dim currentColSpan As Integer = 1
          Dim totalColSpan As Integer = ((count + 1) * 2)
          If totalColSpan <> Me.m_MaxColsCount Then
            currentColSpan = m_MaxColsCount - totalColSpan + 1
          End If

          For i As Integer = 0 To config.GetUpperBound(0)
            Dim pname As String = config(i)
            Dim caption As String = MyBase.GetCaptionByKey(pname)
            Dim toSuppress As Boolean = False
            Dim text As String = Me.GetPropertyValue(pname, table.GetValue(pname), toSuppress, "")
            text = HttpUtility.HtmlEncode(text)

            If Not toSuppress Then
              If i = config.GetUpperBound(0) AndAlso currentColSpan > 1 Then
                buf.Append("<td width=""10%"" style=""color:gray; white-space: nowrap; font: bold 10pt Tahoma,sans-serif;"">").Append(HttpUtility.HtmlEncode(caption)).Append(":&nbsp;</td>" & "<td style=""font: 10pt Tahoma,sans-serif;"" colspan=""" & currentColSpan & """>").Append(text).Append("</td>").Append(vbCrLf)
              Else
                buf.Append("<td width=""10%"" style=""color:gray; white-space: nowrap; font: bold 10pt Tahoma,sans-serif;"">").Append(HttpUtility.HtmlEncode(caption)).Append(":&nbsp;</td>" & "<td style=""font: 10pt Tahoma,sans-serif;"">").Append(text).Append("</td>").Append(vbCrLf)
              End If
            End If
          Next
          buf.Append("</tr>")
          Return True
        End If
      Catch ex As Exception
        MyBase.Portal.Trace.Log(ex, "AppendReview(" & Line & ")", Me)
      End Try
    End Function

    ''' <summary>
    ''' The caption key defaults to the property name.
    ''' </summary>
    Public Function AppendProperty(buf As StringBuilder, table As Tools.Table, pname As String, Optional suppressIf As String = Nothing) As Boolean
      Return AppendProperty(buf, table, pname, pname, suppressIf)
    End Function

    ''' <summary>
    ''' The value is converted to HTML by the formatted-text converter before the row is written.
    ''' The method returns False without writing when the value is suppressed, and also after a
    ''' logged exception.
    ''' </summary>
    Public Function AppendProperty(buf As StringBuilder, table As Tools.Table, CaptionKey As String, pname As String, suppressIf As String) As Boolean
      Try
        Dim toSuppress As Boolean = False
        Dim text As String = Me.GetPropertyValue(pname, table.GetValue(pname), toSuppress, suppressIf)
        text = Nortavex.Controls.FormattedTextConverter.ConvertToHtml(text)

        If toSuppress Then
          Return False
        End If

        Me.HtmlAppendProperty(buf, MyBase.GetCaptionByKey(CaptionKey), text)

        Return True
      Catch ex As Exception
        MyBase.Portal.Trace.Log(ex, "AppendProperty(" & pname & ")", Me)
      End Try
    End Function

    ''' <summary>
    ''' Builds display text and a separate comparison value. Columns ending in _ID or _BOID are
    ''' looked up in the portal cache, showing the medium text and comparing the short text. Dates
    ''' render through GetDateRangeHTML without an end, and an empty date compares as "". SuppressIf
    ''' is a semicolon list. "" suppresses empty values, and "0;-" suppresses "0" or "-" because
    ''' ";0;-;" contains ";0;". A Nothing SuppressIf never suppresses. Suppressed values return
    ''' Nothing.
    ''' </summary>
    Protected Function GetPropertyValue(PropName As String, Value As Object, ByRef ToSuppress As Boolean, Optional SuppressIf As String = Nothing) As String
      Dim text As String = ""
      Dim HighlightValue As String = ""
      If Value IsNot Nothing Then
        If PropName.EndsWith("_ID", StringComparison.InvariantCultureIgnoreCase) OrElse PropName.EndsWith("_BOID", StringComparison.InvariantCultureIgnoreCase) Then
          text = MyBase.Portal.Cache.GetItemTextMedium(CLng(Value))
          HighlightValue = MyBase.Portal.Cache.GetItemTextShort(CLng(Value))
        ElseIf TypeOf Value Is DateTime Then
          text = GetDateRangeHTML(CDate(Value), Nothing)
          If CDate(Value) <> Nothing Then
            HighlightValue = text
          Else
            HighlightValue = ""
          End If
        Else
          text = Value.ToString
          HighlightValue = text
        End If
      End If

      If SuppressIf IsNot Nothing Then
        If (SuppressIf = "" AndAlso HighlightValue = "") OrElse ((";" & SuppressIf & ";").IndexOf(";" & HighlightValue & ";") >= 0) Then
          'The property is missing
          ToSuppress = True
          Return Nothing
        End If
      End If

      ToSuppress = False

      Return text
    End Function

    ''' <summary>
    ''' When the lookup throws, the exception is logged and Nothing is returned.
    ''' </summary>
    Public Function GetPropertyDisplayValue(table As Tools.Table, pname As String, Optional suppressIf As String = Nothing) As String
      Try
        Return GetPropertyValue(pname, table.GetValue(pname), True, suppressIf)
      Catch ex As Exception
        MyBase.Portal.Trace.Log(ex, "GetPropertyDisplayValue(" & pname & ")", Me)
      End Try
    End Function

    ''' <summary>
    ''' Groups related items under the medium cache text of their business object id and writes one
    ''' property row per group. Each row is captioned with the "PreviewPrefixAdditionalRelations"
    ''' text plus the group text. Groups are sorted by caption, and names within a group are sorted
    ''' and deduplicated because the name is the key. Rows with item id 0 are skipped. Names are
    ''' HTML-encoded and joined with ", ".
    ''' </summary>
    Public Overridable Sub AppendAdditionalRelations(buf As StringBuilder)
      Dim displayname As String = ""
      If m_tabItemsAdditionalRelations IsNot Nothing AndAlso m_tabItemsAdditionalRelations.RowCount > 0 Then
        Dim FilterTypeGroups As New SortedList   'im innersten SortedList sind die Namen sortiert
        ' Fills Runtime_DisplayName for every row from its id and boid before the rows are read.
        m_tabItemsAdditionalRelations.FullTranslate(MyBase.Portal, "ItemAdditionalRelation_Related_Item_ID", "ItemAdditionalRelation_Related_Item_BOID", "Runtime_DisplayName", "Long")
        For ir As Integer = 0 To m_tabItemsAdditionalRelations.RowCount - 1
          Dim id As Long = CLng(m_tabItemsAdditionalRelations.GetValue(ir, "ItemAdditionalRelation_Related_Item_ID"))
          If id <> 0 Then
            Dim boid As Long = CLng(m_tabItemsAdditionalRelations.GetValue(ir, "ItemAdditionalRelation_Related_Item_BOID"))
            displayname = CStr(m_tabItemsAdditionalRelations.GetValue(ir, "Runtime_DisplayName"))
            Dim FilterTypeCaption As String = MyBase.Portal.Cache.GetItemTextMedium(boid)

            Dim subgroups As SortedList = DirectCast(FilterTypeGroups.Item(FilterTypeCaption), SortedList)
            If subgroups Is Nothing Then
              subgroups = New SortedList
              FilterTypeGroups.Item(FilterTypeCaption) = subgroups
            End If
            subgroups.Item(displayname) = displayname
          End If
        Next

        For Each entry As DictionaryEntry In FilterTypeGroups
          Dim subgroups As SortedList = DirectCast(entry.Value, SortedList)
          Dim s As String = ""
          For Each subentry As DictionaryEntry In subgroups
            If s <> "" Then s = s & ", "
            s = s & "<span style=""white-space:nowrap;"">"
            s = s & HttpUtility.HtmlEncode(CStr(subentry.Value))
            s = s & "</span>"
          Next
          Me.HtmlAppendProperty(buf, MyBase.GetCaptionByKey("PreviewPrefixAdditionalRelations") & " " & CStr(entry.Key), s)
        Next
      End If
    End Sub

    ''' <summary>
    ''' The default returns 0. Subclasses return the id whose pictures GetEmbeddedImages loads for
    ''' the details view.
    ''' </summary>
    Protected Overridable Function GetEmbeddedContentId(table As Tools.Table) As Long

    End Function

    ''' <summary>
    ''' The default returns Nothing.
    ''' </summary>
    Protected Overridable Function GetEmbeddedPictures(docId As Long) As Dictionary(Of String, Byte())

    End Function


    ''' <summary>
    ''' Used when there is no template. The default returns Nothing, which is then assigned as the
    ''' details value.
    ''' </summary>
    Public Overridable Function GetDefaultPreviewHTML(table As Tools.Table) As String

    End Function


    ''' <summary>
    ''' Interprets the template line by line, case-insensitively, and returns one table followed by
    ''' htmlRemainder, which holds image parts split off html values. The commands are "---" rule,
    ''' "--" comment, empty line spacer, attachments, additionalrelations, noadditionalrelations,
    ''' html:, text: and textorhtml: with a column, prop:, proplist:, propdate: and daterange:. Any
    ''' other line is literal text with [{column}] placeholders, optionally prefixed title:,
    ''' subtitle: or subtitlegray:.
    ''' </summary>
    Public Overridable Function OnGetPreviewHTML(Config() As String, table As Tools.Table) As String
      Dim htmlTitle As New StringBuilder
      Dim htmlRemainder As New StringBuilder
      Dim toRemoveFollowingLines As Boolean = False
      Dim noAdditionalRelations As Boolean = False

      HtmlAppendTableStart(htmlTitle)   'Start the html with an empty table to allow for manipulation with vbcrlf...

      For i As Integer = 0 To Config.GetUpperBound(0)
        Dim text As String = ""
        Dim line As String = Trim(Config(i)) ' should already be trimmed while parsing
        ' A line starting with "?" is skipped when the last evaluated line produced nothing.
        ' Skipped lines and the "---", "--", empty and relations commands leave the flag
        ' unchanged, so a run of "?" lines after an empty value is dropped entirely.
        If Not (line.StartsWith("?") AndAlso toRemoveFollowingLines) Then
          If line.StartsWith("?") Then line = line.Substring(1)

          Dim bits As String() = Split(line, ":")

          If line = "---" Then
            HtmlAppendTableHTML(htmlTitle, "<hr>")
          ElseIf line.StartsWith("--") Then
            'New: Forget about this line (comment)

          ElseIf line = "" Then
            'Add line spacer (previous line was empty)
            HtmlAppendTableSpacer(htmlTitle)
          ElseIf String.Equals(line, "attachments", StringComparison.InvariantCultureIgnoreCase) Then
            ' An attachments row appears only when the menu is enabled, and otherwise the
            ' following "?" lines are dropped.
            toRemoveFollowingLines = Not HtmlAppendTableAttachments(htmlTitle)
          ElseIf String.Equals(line, "noadditionalrelations", StringComparison.InvariantCultureIgnoreCase) Then
            noAdditionalRelations = True
          ElseIf String.Equals(line, "additionalrelations", StringComparison.InvariantCultureIgnoreCase) Then
            noAdditionalRelations = True
            AppendAdditionalRelations(htmlTitle)
          ElseIf line.StartsWith("html:", StringComparison.InvariantCultureIgnoreCase) Then
            ' The column name is the second colon part. html: and textorhtml: are rendered the
            ' same way, while text: is always encoded as plain text.
            text = CStr(table.GetValue(bits(1)))
            If text <> "" Then
              HtmlAppendTablePlainTextOrHTML(htmlTitle, htmlRemainder, text)
            End If
            toRemoveFollowingLines = (text = "")

          ElseIf line.StartsWith("text:", StringComparison.InvariantCultureIgnoreCase) Then
            text = CStr(table.GetValue(bits(1)))
            If text <> "" Then
              HtmlAppendTablePlainText(htmlTitle, text)
            End If
            toRemoveFollowingLines = (text = "")

          ElseIf line.StartsWith("textorhtml:", StringComparison.InvariantCultureIgnoreCase) Then
            text = CStr(table.GetValue(bits(1)))
            If text <> "" Then
              HtmlAppendTablePlainTextOrHTML(htmlTitle, htmlRemainder, text)
            End If
            toRemoveFollowingLines = (text = "")

          ElseIf line.StartsWith("prop:", StringComparison.InvariantCultureIgnoreCase) Then
            ' "prop:Name" suppresses empty values. "prop:Name:list" uses list as SuppressIf with
            ' Name as caption key. Any other number of parts also suppresses only empty values.
            If bits.Length = 3 Then
              If bits(2) = ":" Then
                toRemoveFollowingLines = Not AppendProperty(htmlTitle, table, bits(1))
              Else
                toRemoveFollowingLines = Not AppendProperty(htmlTitle, table, bits(1), bits(2))
              End If
            Else
              toRemoveFollowingLines = Not AppendProperty(htmlTitle, table, bits(1), "")
            End If

          ElseIf line.StartsWith("proplist:", StringComparison.InvariantCultureIgnoreCase) Then
            ' Strips "proplist:" and passes the remaining colon-separated names on.
            Dim text2 As String = "proplist"
            line = line.Substring(text2.Length + 1)

            toRemoveFollowingLines = Not AppendPropList(htmlTitle, table, line)

          ElseIf line.StartsWith("propdate:", StringComparison.InvariantCultureIgnoreCase) Then
            ' "propdate:Name:Date" suppresses empty parts, and a fourth part is used as the
            ' SuppressIf list.
            If bits.Length = 4 Then
              If bits(3) = ":" Then
                toRemoveFollowingLines = Not AppendPropDate(htmlTitle, table, bits(1), bits(2))
              Else
                toRemoveFollowingLines = Not AppendPropDate(htmlTitle, table, bits(1), bits(2), bits(3))
              End If
            Else
              toRemoveFollowingLines = Not AppendPropDate(htmlTitle, table, bits(1), bits(2), "")
            End If

          ElseIf line.StartsWith("daterange:", StringComparison.InvariantCultureIgnoreCase) Then
            ' The caption key is the second part, and the last two parts are the start and end
            ' columns, as in "daterange:Period:Start:End". If both dates are empty, the row is
            ' omitted and the following "?" lines are dropped. A conversion failure is logged and
            ' leaves the flag as it was.
            If bits.Length >= 3 Then
              Try
                Dim d1 As Date = CDate(table.GetValue(bits(bits.Length - 2)))
                Dim d2 As Date = CDate(table.GetValue(bits(bits.Length - 1)))
                If d1 <> Nothing OrElse d2 <> Nothing Then
                  Dim text2 As String = GetDateRangeHTML(d1, d2)
                  Me.HtmlAppendProperty(htmlTitle, MyBase.GetCaptionByKey(bits(1)), text2)
                  toRemoveFollowingLines = False
                Else
                  toRemoveFollowingLines = True
                End If
              Catch ex As Exception
                MyBase.Portal.Trace.Log(ex, "Adding DateRange to HTML: " & line, Me)
              End Try
            End If

          Else 'any other text ([{...}])
            Dim text2 As String = ""

            ' The optional style prefix is recorded and stripped before the placeholders are
            ' parsed.
            If line.StartsWith("title:", StringComparison.InvariantCultureIgnoreCase) Then
              text2 = "title"
              line = line.Substring(text2.Length + 1)
            ElseIf line.StartsWith("subtitle:", StringComparison.InvariantCultureIgnoreCase) Then
              text2 = "subtitle"
              line = line.Substring(text2.Length + 1)
            ElseIf line.StartsWith("subtitlegray:", StringComparison.InvariantCultureIgnoreCase) Then
              text2 = "subtitlegray"
              line = line.Substring(text2.Length + 1)
            End If

            ' Splits at "[{". Each later piece starts with a column name, optionally followed by
            ' ":suppressIf", up to "}]", and then literal text. Literal pieces starting with "<"
            ' are kept as raw HTML, and others are encoded.
            bits = Split(line, "[{")
            Dim suppressFollowup As Boolean = False

            If bits(0).StartsWith("<") Then
              text = bits(0) 'Do not encode
            Else
              text = HtmlEncode(bits(0))
            End If
            For b As Integer = 1 To bits.GetUpperBound(0)
              Dim pos As Integer = bits(b).IndexOf("}]")
              If pos >= 0 Then
                line = bits(b).Substring(0, pos)
                bits(b) = bits(b).Substring(pos + 2)

                pos = line.IndexOf(":")
                Dim suppressIf As String = Nothing
                If pos >= 0 Then
                  suppressIf = line.Substring(pos + 1)
                  line = line.Substring(0, pos)
                End If
                ' Column names are lowercased before the lookup.
                line = line.ToLower(CultureInfo.InvariantCulture)
                Dim s As String = HtmlEncode(GetPropertyDisplayValue(table, line, suppressIf))
                suppressFollowup = (s = "")
                text = text & s
              End If
              ' Literal text after a placeholder is dropped when it starts with "?" and the
              ' placeholder was empty. For example, "[{city}]?, [{zip}]" gives "city, zip" when
              ' city has a value, and just "zip" when it is empty.
              If Not (bits(b).StartsWith("?") AndAlso suppressFollowup) Then
                If bits(b).StartsWith("?") Then
                  bits(b) = bits(b).Substring(1)
                End If
                If bits(b).StartsWith("<") Then
                  text = text & bits(b) 'Do not encode
                Else
                  text = text & HtmlEncode(bits(b))
                End If
                suppressFollowup = (bits(b) = "")
              End If
            Next
            If text <> "" Then
              If text2 = "title" Then
                HtmlAppendTableTitleStart(htmlTitle)
                htmlTitle.Append(text)
                HtmlAppendTableTitleEnd(htmlTitle)
              ElseIf text2 = "subtitle" Then
                HtmlAppendTableSubTitleStart(htmlTitle)
                htmlTitle.Append(text)
                HtmlAppendTableSubTitleEnd(htmlTitle)
              ElseIf text2 = "subtitlegray" Then
                HtmlAppendTableSubTitleGrayStart(htmlTitle)
                htmlTitle.Append(text)
                HtmlAppendTableSubTitleGrayEnd(htmlTitle)
              Else
                HtmlAppendTableHTML(htmlTitle, text)
              End If
            End If
            ' The line counts as empty only when no part produced any text.
            toRemoveFollowingLines = (text = "")
          End If

        End If
      Next

      'Append few items of the EIs into our view in a very very generic way.
      If Not (noAdditionalRelations) Then
        ' Related items are appended at the end unless the template placed them itself or turned
        ' them off.
        AppendAdditionalRelations(htmlTitle)
      End If

      HtmlAppendTableEnd(htmlTitle)
      htmlTitle.Append("<br><br>")

      ' Image parts collected in htmlRemainder follow the table, where the caller's marker split
      ' moves them behind the body.
      Return htmlTitle.ToString & htmlRemainder.ToString

  
    End Function


    ''' <summary>
    ''' The main-table SQL comes from tag 5 of the business object, and ReplaceSQL later resolves
    ''' its placeholders with Item_ID.
    ''' </summary>
    Protected Overridable Function GetPreviewTableSQL() As String
      Return Me.BusinessObject.Tags(5)
    End Function


    ''' <summary>
    ''' The template comes from tag 6, trimmed so that whitespace alone counts as no template.
    ''' </summary>
    Protected Overridable Function GetPreviewHTMLTemplate() As String
      Return Me.BusinessObject.Tags(6).Trim
    End Function


    ''' <summary>
    ''' Formats a start/end pair. The start gets "ddd, dd.MM." plus the year only when the years
    ''' differ or both fall on the same day, plus " HH:mm" when it is not midnight. An end on the
    ''' same day adds only " - HH:mm" when non-zero, and an end on another day adds its full date
    ''' and time. With no start and a later end, the text becomes "- " plus the end. The result is
    ''' trimmed and HTML-encoded.
    ''' </summary>
    Public Function GetDateRangeHTML(d1 As Date, d2 As Date) As String
      Dim datestring As String = ""

      'Startdate
      If d1 <> Nothing Then
        datestring = Format(d1, "ddd, dd.MM.") 'datum
        ' An empty end date has year 1, so a single date shows its year.
        If d1.Year <> d2.Year OrElse d2.Date = d1.Date Then
          datestring = datestring & Format(d1, "yyyy")
        End If
        If d1.TimeOfDay.TotalMinutes > 0 Then
          datestring = datestring & Format(d1, " HH:mm")
        End If
      Else
        datestring = "(" & Me.GetCaptionByKey("NoStartDate") & ")"
      End If

      'Enddate
      If d2 <> Nothing Then
        If d2.Date = d1.Date Then
          If d2.TimeOfDay.TotalMinutes <> 0 Then
            datestring = datestring & " - " & Format(d2, "HH:mm")
          End If
        Else
          If d1 = Nothing Then
            datestring = ""
          End If
          datestring = datestring & " - " & Format(d2, "ddd, dd.MM.yyyy")
          If d2.TimeOfDay.TotalMinutes > 0 Then
            datestring = datestring & Format(d2, " HH:mm")
          End If
        End If
      End If

      Return HttpUtility.HtmlEncode(Trim(datestring))
    End Function

    ''' <summary>
    ''' Replaces [{MaxColsCount}] with the column count and [{MaxColsCountMinusOne}] with the column count minus one.
    ''' Additionally wraps the html into html and body tags, keeping inline images after the body.
    ''' </summary>
    ''' <param name="phtm">the html</param>
    ''' <returns>the modified html</returns>
    ''' <remarks></remarks>
    Protected Function PostProcessPreviewHtmlBase(phtm As String) As String
      phtm = Me.ReplaceMaxColsCount(phtm)

      Dim previewHTML As String = ""
      Dim idx = phtm.IndexOf("<!------BW2HTMLInlineImage: ")
      If idx >= 0 Then
        previewHTML = "<html><body>" & phtm.Substring(0, idx) & "</body></html>" & phtm.Substring(idx)
      Else
        previewHTML = "<html><body>" & phtm & "</body></html>"
      End If

      Return previewHTML
    End Function

    ''' <summary>
    ''' returns the number of columns of the preview template
    ''' </summary>
    ''' <param name="Config">the preview template in parsed lines</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetMaxColsCount(Config() As String) As Integer
      ' Starts from the default count. Each propdate line needs at least 3 columns, and each
      ' proplist line two per name. For example, "proplist:a:b:c" needs 6, which then wins over a
      ' propdate line.
      Dim maxColsCount As Integer = Me.m_DefaultMaxColsCount
      For i As Integer = 0 To Config.GetUpperBound(0)
        Dim line As String = Trim(Config(i))
        If line.StartsWith("propdate:", StringComparison.InvariantCultureIgnoreCase) Then
          maxColsCount = Math.Max(3, maxColsCount)
        ElseIf line.StartsWith("proplist:", StringComparison.InvariantCultureIgnoreCase) Then
          Dim text2 As String = "proplist"
          line = line.Substring(text2.Length + 1)

          Dim bits As String() = Split(line, ":")
          Dim newColsCount As Integer = 2 * (bits.GetUpperBound(0) + 1)
          maxColsCount = Math.Max(newColsCount, maxColsCount)
        End If
      Next

      Return maxColsCount
    End Function

    ''' <summary>
    ''' Replaces [{MaxColsCount}] with the current column count and [{MaxColsCountMinusOne}] with the current column count minus one.
    ''' </summary>
    ''' <param name="HTML">the html in which the coun should be replaced</param>
    ''' <returns>the html with replaced [{MaxColsCount}] and [{MaxColsCountMinusOne}]</returns>
    ''' <remarks></remarks>
    Protected Function ReplaceMaxColsCount(HTML As String) As String
      Return Me.ReplaceMaxColsCount(HTML, Me.m_MaxColsCount)
    End Function
    ''' <summary>
    ''' Replaces [{MaxColsCount}] with the given column count and [{MaxColsCountMinusOne}] with the given column count minus one.
    ''' </summary>
    ''' <param name="HTML">the html in which the coun should be replaced</param>
    ''' <param name="maxColCount">the desired col count</param>
    ''' <returns>the html with replaced [{MaxColsCount}] and [{MaxColsCountMinusOne}]</returns>
    ''' <remarks></remarks>
    Public Shared Function ReplaceMaxColsCount(HTML As String, maxColCount As Integer) As String
      ' Empty or Nothing HTML is returned unchanged, and matching is case-insensitive. For
      ' example, a count of 3 turns [{MaxColsCount}] into 3 and [{MaxColsCountMinusOne}] into 2,
      ' so a caption cell plus a value cell spanning 2 fills a 3-column row.
      If HTML <> "" Then
        HTML = Replace(HTML, "[{MaxColsCount}]", maxColCount, , , CompareMethod.Text)
        HTML = Replace(HTML, "[{MaxColsCountMinusOne}]", maxColCount - 1, , , CompareMethod.Text)
      End If

      Return HTML
    End Function

    ''' <summary>
    ''' Returns True when any filter toolbar on the host has a selected filter whose SQL restriction
    ''' mentions tbw2itemsreads, matched case-insensitively. RememberItemRead then leaves the timer
    ''' stopped.
    ''' </summary>
    Private Function IgnoreItemRead() As Boolean
      If Host Is Nothing Then Return False

      For Each ctrl As Control In Host.GetControls()
        If TypeOf (ctrl) Is FilterToolbar Then
          Dim filters As List(Of BusinessObjects.SimpleSQLFilter) = DirectCast(ctrl, FilterToolbar).SelectedFilters
          For Each filter As BusinessObjects.SimpleSQLFilter In filters
            If InStr(filter.SQLRestriction, "tbw2itemsreads", CompareMethod.Text) > 0 Then Return True
          Next
        End If
      Next

      Return False
    End Function

    ''' <summary>
    ''' Line breaks (CRLF and CR are first normalized to LF) become "&lt;/br&gt;" after encoding,
    ''' inside a tt element. style is raw attribute text such as style="...".
    ''' </summary>
    Public Shared Function HtmlAppendPlainText(buf As StringBuilder, text As String, Optional style As String = "") As StringBuilder
      buf.Append("<tt")
      If style <> "" Then buf.Append(" ").Append(style)
      buf.Append(">")
      buf.Append(Replace(HttpUtility.HtmlEncode(Replace(Replace(text, vbCrLf, vbLf), vbCr, vbLf)), vbLf, "</br>"))
      buf.Append("</tt>")
      Return buf
    End Function

    ''' <summary>
    ''' Text beginning with "{\rtf" is first converted to HTML with item links expanded. Bw2 HTML
    ''' has its body inserted inside tt. A full document with body tags goes through SplitDocument,
    ''' which sends inline image parts to imgSB, and the content between the first body start and
    ''' last body end tag is inserted. Fragments with tr, font, span or div pairs are inserted after
    ''' the split. Anything else, including a document whose body tags are out of order, is encoded
    ''' as plain text.
    ''' </summary>
    Public Shared Function HtmlAppendPlainTextOrHTML(buf As StringBuilder, imgSB As System.Text.StringBuilder, text As String, Optional style As String = "") As StringBuilder
      If text.StartsWith("{\rtf") Then
        text = Nortavex.Controls.FormattedTextConverter.ConvertToHtml(text)
        text = ReplaceBusinessItemLinks(text)
      End If
      If Tools.FormattedTextConverter.IsBw2Html(text) Then
        buf.Append("<tt")
        If style <> "" Then buf.Append(" ").Append(style)
        buf.Append(">")

        text = Tools.FormattedTextConverter.GetHtmlBody(text)
        text = ReplaceBusinessItemLinks(text)
        buf.Append(text)

        buf.AppendLine("</tt>")

        Return buf

      ElseIf InStr(text, "<body", CompareMethod.Text) > 0 AndAlso InStr(text, "</body", CompareMethod.Text) > 0 Then
        'Add the html
        text = Tools.HtmlHelper.SplitDocument(text, imgSB)

        ' Pairing the first opening tag with the last closing tag keeps everything between them,
        ' even when the text has several end tags.
        Dim MatchBodyStart As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(text, "<body[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
        Dim matchEndBodys As System.Text.RegularExpressions.MatchCollection = System.Text.RegularExpressions.Regex.Matches(text, "</body[^>]*>", System.Text.RegularExpressions.RegexOptions.IgnoreCase Or System.Text.RegularExpressions.RegexOptions.Multiline)
        If matchEndBodys IsNot Nothing AndAlso matchEndBodys.Count > 0 Then
          Dim matchEndBody As System.Text.RegularExpressions.Match = matchEndBodys(matchEndBodys.Count - 1)
          If MatchBodyStart.Success AndAlso matchEndBody.Success Then
            'Check match index
            If MatchBodyStart.Index < matchEndBody.Index Then
              'Ok, cut off
              If (style <> "") Then buf.Append("<span ").Append(style).Append(">")
              buf.Append(text.Substring(MatchBodyStart.Index + MatchBodyStart.Length, matchEndBody.Index - (MatchBodyStart.Index + MatchBodyStart.Length)))
              If (style <> "") Then buf.Append("</span>")
              Return buf    'Everything done
            End If
          End If
        End If

        'Just a simple security fallback
      ElseIf (InStr(text, "<tr", CompareMethod.Text) > 0 AndAlso InStr(text, "</tr", CompareMethod.Text) > 0) _
      OrElse (InStr(text, "<font", CompareMethod.Text) > 0 AndAlso InStr(text, "</font", CompareMethod.Text) > 0) _
      OrElse (InStr(text, "<span", CompareMethod.Text) > 0 AndAlso InStr(text, "</span", CompareMethod.Text) > 0) _
      OrElse (InStr(text, "<div", CompareMethod.Text) > 0 AndAlso InStr(text, "</div", CompareMethod.Text) > 0) _
      Then
        text = Tools.HtmlHelper.SplitDocument(text, imgSB)

        If (style <> "") Then buf.Append("<span ").Append(style).Append(">")
        buf.Append(text)
        If (style <> "") Then buf.Append("</span>")

        Return buf
      End If

      buf.Append("<tt")
      If style <> "" Then buf.Append(" ").Append(style)
      buf.Append(">")
      buf.Append(Replace(HttpUtility.HtmlEncode(Replace(Replace(text, vbCrLf, vbLf), vbCr, vbLf)), vbLf, "</br>"))
      buf.Append("</tt>")
      Return buf
    End Function

    ''' <summary>
    ''' Replaces item links with BusinessItemLink.Html. The encoded "&amp;lt;" form is searched
    ''' first, and the raw "&lt;" form only if no encoded one exists. Each match runs to the next
    ''' right chevron, and the search resumes after the inserted HTML so replaced text is not
    ''' scanned again. An exception ends the loop and returns the text as replaced so far.
    ''' </summary>
    Protected Shared Function ReplaceBusinessItemLinks(text As String) As String
      If String.IsNullOrEmpty(text) Then Return text
      Dim leftChevron As String = "&lt;"
      Dim rightChevron As String = "&gt;"
      Dim url As String = leftChevron & "http://primeportal/"
      Try
        Dim begin As Integer = text.IndexOf(url)
        If begin < 0 Then
          leftChevron = "<"
          rightChevron = ">"
          url = leftChevron & "http://primeportal/"
          begin = text.IndexOf(url)
        End If
        While begin >= 0
          Dim endPos As Integer = text.IndexOf(rightChevron, begin)
          Dim link As BusinessItemLink = BusinessItemLink.Parse(text.Substring(begin, endPos - begin), text.Substring(begin + leftChevron.Length, endPos - begin - leftChevron.Length))
          text = text.Remove(begin, endPos - begin + rightChevron.Length).Insert(begin, link.Html)
          begin = text.IndexOf(url, begin + link.Html.Length)
        End While
      Catch

      End Try
      Return text
    End Function

    ''' <summary>
    ''' Full-document variant of HtmlAppendPlainText without a style.
    ''' </summary>
    Public Shared Function WrapPlainTextIntoHTML(text As String) As String
      Return "<html><body><tt>" & Replace(HttpUtility.HtmlEncode(Replace(Replace(text, vbCrLf, vbLf), vbCr, vbLf)), vbLf, "</br>") & "</tt></body></html>"
    End Function


    Public Shared Function HtmlEncode(text As String) As String
      Return HttpUtility.HtmlEncode(text)
    End Function

    ''' <summary>
    ''' The caption is encoded but valueHTML is inserted raw, so callers encode values themselves.
    ''' The value cell spans [{MaxColsCountMinusOne}], so the finished HTML must go through
    ''' ReplaceMaxColsCount.
    ''' </summary>
    Public Shared Function HtmlAppendProperty(buf As StringBuilder, caption As String, valueHTML As String) As StringBuilder
      buf.Append("<tr style=""vertical-align:top; ""><td width=""10%"" style=""color:gray; white-space: nowrap; font: bold 10pt Tahoma,sans-serif;"">").Append(HttpUtility.HtmlEncode(caption)).Append(":&nbsp;</td>" & "<td colspan=""[{MaxColsCountMinusOne}]"" style=""font: 10pt Tahoma,sans-serif;"">").Append(valueHTML).Append("</td></tr>").Append(vbCrLf)
      Return buf
    End Function

    ''' <summary>
    ''' Returns plain attachment captions as one table row, or an empty string while the attachments
    ''' menu is disabled.
    ''' </summary>
    Protected Function GetAttachmentsTableRowHTML() As String
      Dim s As String = ""
      If Menus("CurrentAttachments").Enabled Then
        s = s & "<tr style=""vertical-align:top; ""><td width=""10%""><span style=""color:gray; font: bold 10pt Tahoma,sans-serif;"">" & MyBase.GetCaptionByKey("Documents") & ":&nbsp;</td><td><span style=""font: 10pt Tahoma,sans-serif;"">"
        For Each mi As MenuItem In Menus("CurrentAttachments").GetChildren()
          s = s & "<span style=""white-space:nowrap;"">" & HttpUtility.HtmlEncode(mi.CurrentCaption) & "</span> "
        Next
        s = s & "</td></tr>"

      End If
      Return s
    End Function

    ''' <summary>
    ''' Writes a Documents row with one link per attachment menu item whose key has three colon
    ''' parts. Each link path is built from the portal GUID, the document boid and the document id.
    ''' Returns True when the menu is enabled, and otherwise returns False without writing, which
    ''' makes OnGetPreviewHTML drop the following "?" lines.
    ''' </summary>
    Protected Function HtmlAppendTableAttachments(buf As StringBuilder) As Boolean
      Dim s As String = ""
      If Menus("CurrentAttachments").Enabled Then
        Dim mis As MenuItem() = Menus("CurrentAttachments").GetChildren()
        For i As Integer = 0 To mis.GetUpperBound(0)
          Dim mi As MenuItem = mis(i)
          Dim keys As String() = mi.Key.Split(":"c)
          If keys.Length = 3 Then
            'keys(0) = "OpenAttachment"
            'keys(1) = document id
            'keys(2) = document business object id
            s = s & "<a href=""primeref://primeportal/" & Portal.GUID & "/openitem/" & keys(2) & "/" & keys(1) & """>" & HttpUtility.HtmlEncode(mi.CurrentCaption) & "</span></a>"
            If i < mis.GetUpperBound(0) Then s = s & "; "
          End If
        Next

        Me.HtmlAppendProperty(buf, MyBase.GetCaptionByKey("Documents"), s)
        Return True
      End If
    End Function

    ''' <summary>
    ''' The table and row helpers write fixed markup. Full-width cells carry [{MaxColsCount}], which
    ''' is resolved once the column count is known.
    ''' </summary>
    Public Shared Function HtmlAppendTableStart(buf As StringBuilder) As StringBuilder
      buf.Append("<table width=""100%"" border=""0"" cellpadding=""1"" cellspacing=""0"">")
      Return buf
    End Function

    Public Shared Function HtmlAppendTableEnd(buf As StringBuilder) As StringBuilder
      buf.Append("</table>")
      Return buf
    End Function

    Public Shared Function HtmlAppendTableTitleStart(buf As StringBuilder) As StringBuilder
      buf.Append("<tr style=""vertical-align:top; ""><td colspan=""[{MaxColsCount}]"" style=""font: bold 12pt Arial,sans-serif"">")
      Return buf
    End Function

    Public Shared Function HtmlAppendTableTitleEnd(buf As StringBuilder) As StringBuilder
      buf.Append("</td></tr>")
      Return buf
    End Function

    Protected Function HtmlAppendTableSubTitleStart(buf As StringBuilder) As StringBuilder
      buf.Append("<tr style=""vertical-align:top; ""><td colspan=""[{MaxColsCount}]"" style=""font: bold 10pt Tahoma,sans-serif"">")
      Return buf
    End Function

    Protected Function HtmlAppendTableSubTitleEnd(buf As StringBuilder) As StringBuilder
      buf.Append("</td></tr>")
      Return buf
    End Function

    ''' <summary>
    ''' A full-width row with a 4pt non-breaking space gives a small vertical gap.
    ''' </summary>
    Public Shared Function HtmlAppendTableSpacer(buf As StringBuilder) As StringBuilder
      buf.Append("<tr style=""vertical-align:top; ""><td colspan=""[{MaxColsCount}]"" style=""font: 4pt Tahoma,sans-serif"">&nbsp;</td></tr>")
      Return buf
    End Function

    Public Shared Function HtmlAppendTableRowStart(buf As StringBuilder) As StringBuilder
      buf.Append("<tr style=""vertical-align:top; ""><td colspan=""[{MaxColsCount}]"" style=""font: 10pt Tahoma,sans-serif"">")
      Return buf
    End Function

    Public Shared Function HtmlAppendTableRowEnd(buf As StringBuilder) As StringBuilder
      buf.Append("</td></tr>")
      Return buf
    End Function

    Protected Function HtmlAppendTableHTML(buf As StringBuilder, HTML As String) As StringBuilder
      HtmlAppendTableRowStart(buf)
      buf.Append(HTML)
      HtmlAppendTableRowEnd(buf)
      Return buf
    End Function

    Protected Function HtmlAppendTableSubTitleGrayStart(buf As StringBuilder) As StringBuilder
      buf.Append("<tr style=""vertical-align:top; ""><td colspan=""[{MaxColsCount}]""><span style=""color:gray; font: bold 10pt Tahoma,sans-serif"">")
      Return buf
    End Function

    Protected Function HtmlAppendTableSubTitleGrayEnd(buf As StringBuilder) As StringBuilder
      buf.Append("</span></td></tr>")
      Return buf
    End Function

    ''' <summary>
    ''' Plain-text variant of a full-width row.
    ''' </summary>
    Protected Function HtmlAppendTablePlainText(buf As StringBuilder, text As String) As StringBuilder
      buf.Append("<tr style=""vertical-align:top; ""><td colspan=""[{MaxColsCount}]"">")
      Me.HtmlAppendPlainText(buf, text, "style=""font: 10pt Tahoma,sans-serif""")
      buf.Append("</td></tr>")
      Return buf
    End Function

    ''' <summary>
    ''' Same full-width row, but the text may be HTML, with inline image parts going to imgSB.
    ''' </summary>
    Protected Function HtmlAppendTablePlainTextOrHTML(buf As StringBuilder, imgSB As System.Text.StringBuilder, text As String) As StringBuilder
      buf.Append("<tr style=""vertical-align:top; ""><td colspan=""[{MaxColsCount}]"">")
      Me.HtmlAppendPlainTextOrHTML(buf, imgSB, text, "style=""font: 10pt Tahoma,sans-serif""")
      buf.Append("</td></tr>")
      Return buf
    End Function

    ''' <summary>
    ''' Appends the given Value as a row with two columns to the given StringBuilder.
    ''' </summary>
    ''' <param name="buf">the StringBuilder to which the row is added</param>
    ''' <param name="imgSB">the StringBuilder that holds the inline images</param>
    ''' <param name="text">the text to append - it maybe html</param>
    ''' <param name="caption">the caption of the row</param>
    ''' <returns>the given StringBuilder after appending the row</returns>
    ''' <remarks></remarks>
    Protected Function HtmlAppendTablePlainTextOrHTML(buf As StringBuilder, imgSB As System.Text.StringBuilder, text As String, caption As String) As StringBuilder
      buf.Append("<tr style=""vertical-align:top; ""><td width=""10%"" style=""color:gray; white-space: nowrap; font: bold 10pt Tahoma,sans-serif;"">").Append(HttpUtility.HtmlEncode(caption)).Append(":&nbsp;</td>" & "<td colspan=""[{MaxColsCountMinusOne}]"" style=""font: 10pt Tahoma,sans-serif;"">")
      Me.HtmlAppendPlainTextOrHTML(buf, imgSB, text, "style=""font: 10pt Tahoma,sans-serif""")
      buf.Append("</td></tr>").Append(vbCrLf)
      Return buf
    End Function

    ''' <summary>
    ''' Acts only for web export and a host available in web. It writes the search-result control's
    ''' layout into a separate indented writer, then strips every numeric height attribute with a
    ''' case-insensitive regex. The result is written raw inside an OverviewBaseSearch element with
    ''' style attribute 13. The Finally block closes the inner writers even if the export throws.
    ''' </summary>
    Public Overrides Sub OnExportLayout(tw As System.Xml.XmlTextWriter, Context As ExportContext)
      If Context Is Nothing Then Return
      If Host Is Nothing Then Return

      Select Case Context.Type
        Case ExportContext.ExportType.Web
          If Host.AvailableInWeb Then
            tw.WriteStartElement("OverviewBaseSearch")
            tw.WriteAttributeString("OverviewBaseSearchStyle", "13")

            Dim sw As New System.IO.StringWriter
            Dim xtw As New System.Xml.XmlTextWriter(sw)
            Try
              xtw.Indentation = 2
              xtw.IndentChar = " "c
              xtw.Formatting = System.Xml.Formatting.Indented

              Host.Control(m_TGSearchResultName).ExportLayout(xtw, Context)

              Dim str As String = sw.ToString
              str = System.Text.RegularExpressions.Regex.Replace(str, "height=""[0-9]*""", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
              tw.WriteRaw(str)
            Finally
              If xtw IsNot Nothing Then xtw.Close()
              If sw IsNot Nothing Then sw.Close()
            End Try

            tw.WriteEndElement()
          End If


      End Select
    End Sub

    ''' <summary>
    ''' Handles both viewers' print requests. Two-viewer mode calls PrintPreview, which is empty
    ''' here, and single-viewer mode prints the details viewer.
    ''' </summary>
    Private Sub OnPrintPreview(sender As Object, args As EventArgs) Handles m_TitleControl.OnPrint, m_DetailsControl.OnPrint
      If HasTitleControl Then
        PrintPreview()
      Else
        m_DetailsControl.Print()
      End If
    End Sub

    ''' <summary>
    ''' Copy-all in two-viewer mode rewrites each viewer's "Temp_files" references to absolute paths
    ''' under its loaded document's folder. It then merges title, a thin separator and details with
    ''' the details' embedded images and puts the result on the clipboard. If only one side has
    ''' HTML, that side is copied alone. Copy-selected copies from whichever viewer has focus.
    ''' </summary>
    Private Sub OnCopyPreview(sender As Object, args As Nortavex.Controls.HTMLViewerControl.CopyEventArgs) Handles m_TitleControl.OnCopy, m_DetailsControl.OnCopy
      If HasTitleControl Then
        If args.CopyAll Then
          'Get the HTML of title and details to combine them
          Dim titleHtml As String = m_TitleControl.Html.Replace("Temp_files", IO.Path.Combine(IO.Path.GetDirectoryName(m_TitleControl.Document.Url.LocalPath), "Temp_files"))
          Dim detailsHtml As String = m_DetailsControl.Html.Replace("Temp_files", IO.Path.Combine(IO.Path.GetDirectoryName(m_DetailsControl.Document.Url.LocalPath), "Temp_files"))

          Dim mergedHtml As String = String.Empty
          If Not String.IsNullOrEmpty(titleHtml) AndAlso Not String.IsNullOrEmpty(detailsHtml) Then
            'Now merge the Html and copy it into the clipboard. Specify Content-ID for the embedded
            'images. The details property name is required because the photos+logo of contacts are embedded to details and not title html
            Dim emptyLine As String = "<html><body><table width=""100%""><tr><td style=""border-top:0px #FFFFFF solid;border-right:0px #FFFFFF solid;border-bottom:1px #000000 solid;border-left:0px #FFFFFF solid""><span style=""font-size:1pt;"">&nbsp;</span></td></tr></table></body></html>"
            mergedHtml = Nortavex.Controls.FormattedTextConverter.MergeHtmlContent(New String() {titleHtml, emptyLine, detailsHtml}, GetEmbeddedImages(HtmlDetailsPropertyName))
          ElseIf Not String.IsNullOrEmpty(titleHtml) Then
            mergedHtml = titleHtml
          Else
            mergedHtml = detailsHtml
          End If
          If Not String.IsNullOrEmpty(mergedHtml) Then
            Try
              Nortavex.Controls.FormattedTextConverter.CopyToClipboard(mergedHtml)
            Catch ex As Exception
              Portal.Trace.Log(ex, "Failed to copy preview content into the clipboard", Me)
            End Try
          End If
        Else
          If m_TitleControl.HasFocus() Then
            m_TitleControl.CopySelected()
          ElseIf m_DetailsControl.HasFocus() Then
            m_DetailsControl.CopySelected()
          End If
        End If
      Else
        If args.CopyAll Then
          m_DetailsControl.Copy()
        Else
          m_DetailsControl.CopySelected()
        End If
      End If
    End Sub

    Public Overridable Sub PrintPreview()
    End Sub

    ''' <summary>
    ''' The details property uses the id from the last main table, and any other property name gets
    ''' id 0.
    ''' </summary>
    Public Function GetEmbeddedImages(propertyName As String) As Dictionary(Of String, Byte()) Implements IRichContentItem.GetEmbeddedImages
      If (propertyName = HtmlDetailsPropertyName) Then
        Return Me.GetEmbeddedPictures(m_EmbeddedContentId)
      Else
        Return Me.GetEmbeddedPictures(0)
      End If
    End Function

    Public Sub SetEmbeddedImages(propertyName As String, images As Dictionary(Of String, Byte())) Implements IRichContentItem.SetEmbeddedImages
      ' The preview is read-only, so any attempt to store embedded images throws.
      Throw New NotImplementedException("Preview does not support updating embedded content")
    End Sub

    Public Function RequiresInlineImages(propertyName As String) As Boolean Implements IRichContentItem.RequiresInlineImages
      Return False
    End Function

    Public Function InlineCssStyles(propertyName As String) As Boolean Implements IRichContentItem.InlineCssStyles
      Return False
    End Function
  End Class

End Namespace
