' Shows a rich tooltip for a business item over a region of a host control, building its panels
' from an XML tooltip definition or falling back to cached or default text. TriggerShow stores the
' item, bounds and definition (parsed from given XML, or from the business object's ToolTipXML and
' cached per business object and version), and Show turns that definition into panel parameters
' through FillParams, which runs the queries PrepareQueries built and fills caption, image, text,
' property and data-table panels. While visible, a region joining the item bounds and the tooltip
' window decides when to hide: AutoHide is polled by a 500 ms timer and by mouse moves, and Hide
' replays a show request that arrived while another tooltip was open. Query keys (main,
' sqlprops:name, relationsN) are shared by query building, data retrieval and panel filling, so
' every pass must walk the panels in the same order.
Imports System.Windows.Forms
Imports System.Xml
Imports System.IO
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database

Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports OblaTec.BW2Browser.Tools

Namespace Infos.Tooltip

  Partial Public Class Tooltip
    Inherits TooltipComponent.TextTooltip

#Region "DllImports"

    ''' <summary>
    ''' Win32 key state query; OnShow tests the high bit (&amp;H8000) of the result, which is set
    ''' while the key is held down.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function GetAsyncKeyState(ByVal vKey As Integer) As Short

    End Function

#End Region

    ''' <summary>
    ''' Action names parsed from the text before the first colon of a clicked link's data in
    ''' OnLinkClicked; the parse is case-sensitive, so the link prefix must match these names
    ''' exactly.
    ''' </summary>
    Private Enum LinkActions
      Unknown
      Email
      Phone
      WebSite
      OpenItem
    End Enum

    ''' <summary>
    ''' A parsed tooltip definition plus its prepared SQL keyed by query name. Version is compared
    ''' with the business object's configured version to decide whether a cached copy is stale;
    ''' definitions built from XML passed directly to TriggerShow get 0.
    ''' </summary>
    Private Class Definition
      Public Tooltip As TooltipXML
      Public Queries As Dictionary(Of String, String)
      Public Version As Long
    End Class

    ''' <summary>
    ''' Dictionary that remembers insertion order in m_ItemsQueue and evicts the oldest key when Add
    ''' is called with CacheSize keys already queued. For example, with the default size 30 and 30
    ''' keys queued, adding a 31st removes the first queued key before storing the new one.
    ''' </summary>
    Private Class DictionaryCache(Of T, K)
      Inherits Dictionary(Of T, K)

      Private m_ItemsQueue As New List(Of T)
      Public CacheSize As Integer = 30

      Public Sub Add(key As T, value As K)
        If m_ItemsQueue.Count >= CacheSize Then
          Dim oldestKey = m_ItemsQueue(0)
          Me.Remove(oldestKey)
        End If

        ' Re-adding an existing key would make the base Add throw, so the old entry is dropped and
        ' its key requeued at the end.
        If m_ItemsQueue.Contains(key) Then Me.Remove(key)
        m_ItemsQueue.Add(key)
        MyBase.Add(key, value)
      End Sub

      ''' <summary>
      ''' Shadows rather than overrides, so the queue is only kept in step when the call is made
      ''' through a DictionaryCache reference.
      ''' </summary>
      Public Shadows Sub Clear()
        m_ItemsQueue.Clear()
        MyBase.Clear()
      End Sub

      ''' <summary>
      ''' Removing the key from the queue as well keeps eviction order aligned with the dictionary
      ''' contents.
      ''' </summary>
      Public Shadows Function Remove(key As T) As Boolean
        If Me.ContainsKey(key) Then
          m_ItemsQueue.Remove(key)
        End If

        MyBase.Remove(key)
      End Function
    End Class

    Private ReadOnly Property Portal As Portal
      Get
        Return OblaTec.BW2Browser.Portal.CurrentInstance
      End Get
    End Property

    ''' <summary>
    ''' State of the pending or current show request: item ID, fallback text, the item's bounds in
    ''' the control's client coordinates, and preset panel parameters that bypass definition lookup
    ''' when set.
    ''' </summary>
    Private m_ItemID As Long
    Private m_DefaultText As String
    Private m_Bounds As Rectangle
    Private m_Params As Object

    Private ReadOnly Property CurrentControl As Windows.Forms.Control
      Get
        Return Me.m_CurrentControl
      End Get
    End Property

    ''' <summary>
    ''' True only while a host control is set and not disposed; guards handler changes and refreshes
    ''' on that control.
    ''' </summary>
    Private ReadOnly Property IsCurrentControlValid As Boolean
      Get
        Return Me.m_CurrentControl IsNot Nothing AndAlso Not Me.m_CurrentControl.IsDisposed
      End Get
    End Property

    ''' <summary>
    ''' Definition built from XML passed directly to TriggerShow; it serves one show and is never
    ''' cached. Cached definitions are keyed by business object ID.
    ''' </summary>
    Private m_TempDefinition As Definition
    Private m_CachedDefinitions As New DictionaryCache(Of Long, Definition)
    ''' <summary>
    ''' Queued show request as five entries in fixed order: control, item ID, default text, bounds,
    ''' XML. Hide reads indices 0 to 4, replays them and clears the list.
    ''' </summary>
    Private m_CachedTooltip As New List(Of Object)

    ''' <summary>
    ''' Polls AutoHide every 500 ms while the tooltip is shown; see ClosingTimer_Elapsed.
    ''' </summary>
    Private m_ClosingTimer As New Timers.Timer(500)

    ''' <summary>
    ''' A VB array bound of 1 gives two styles: the bold caption column and the value column of
    ''' property panels, used as templates by FillProperties.
    ''' </summary>
    Private m_Columns As TooltipComponent.Panels.Table.ColumnStyle() = New TooltipComponent.Panels.Table.ColumnStyle(1) {}

    ''' <summary>
    ''' Turning the tooltip on always passes through; turning it off is ignored unless a host
    ''' control is currently set.
    ''' </summary>
    Public Overrides Property Active() As Boolean
      Get
        Return MyBase.Active
      End Get
      Set(value As Boolean)
        If value OrElse CurrentControl IsNot Nothing Then
          MyBase.Active = value
        End If
      End Set
    End Property

    Public ReadOnly Property IsVisible As Boolean
      Get
        Return Me.Form.Visible()
      End Get
    End Property

    Public Sub New()
      m_Columns(0) = New TooltipComponent.Panels.Table.ColumnStyle()
      m_Columns(0).AutoSize = True
      m_Columns(0).Alignment = ContentAlignment.MiddleLeft
      m_Columns(0).Font = New Font(Font, FontStyle.Bold)
      m_Columns(1) = New TooltipComponent.Panels.Table.ColumnStyle()
      m_Columns(1).AutoSize = True
      m_Columns(1).Alignment = ContentAlignment.MiddleLeft

      ' Raising Elapsed through the form marshals the timer callback onto the UI thread, so
      ' AutoHide can touch controls.
      m_ClosingTimer.SynchronizingObject = Me.Form()
      AddHandler m_ClosingTimer.Elapsed, AddressOf ClosingTimer_Elapsed
    End Sub

    ''' <summary>
    ''' Returns Nothing for empty XML or when no element named Tooltip is found; otherwise the first
    ''' Tooltip element is deserialized and its queries are prepared for the given item right away.
    ''' </summary>
    Private Function LoadXMLDefinition(ItemID As Long, xml As String) As Definition
      If xml <> "" Then
        Dim settings = New XmlReaderSettings()
        settings.IgnoreComments = True
        settings.IgnoreWhitespace = True

        Dim reader = XmlReader.Create(New StringReader(xml), settings)
        While reader.Read()
          If reader.Name = "Tooltip" Then
            Dim def As New Definition()
            def.Tooltip = TooltipXML.Deserialize(reader.ReadSubtree())
            def.Queries = PrepareQueries(ItemID, def.Tooltip)
            Return def
          End If
        End While
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' True when any SQLProperties panel in the definition supplies a value under this name.
    ''' </summary>
    Private Function IsSQLProperty(tt As TooltipXML, name As String) As Boolean
      For Each panel In tt.Panels
        If TypeOf panel Is SQLProperties Then
          If DirectCast(panel, SQLProperties).Item(name) IsNot Nothing Then Return True
        End If
      Next
      Return False
    End Function

    ''' <summary>
    ''' Collects property and linked property names for the main query, skipping names an
    ''' SQLProperties panel supplies, since those are read from their own sqlprops queries in
    ''' GetPropertyValue.
    ''' </summary>
    Private Function GetProperties(tt As TooltipXML, props As Properties) As List(Of String)
      Dim names As New List(Of String)
      For Each prop In props.Items
        If Not IsSQLProperty(tt, prop.PropertyName) Then names.Add(prop.PropertyName)
        If Not String.IsNullOrEmpty(prop.LinkedPropertyName) Then
          If Not IsSQLProperty(tt, prop.LinkedPropertyName) Then names.Add(prop.LinkedPropertyName)
        End If
      Next
      Return names
    End Function

    ''' <summary>
    ''' Unfiltered variant used for data-table columns, which are selected by the table's own query.
    ''' </summary>
    Private Function GetProperties(props As Properties) As List(Of String)
      Dim names As New List(Of String)
      For Each prop In props.Items
        names.Add(prop.PropertyName)
        If Not String.IsNullOrEmpty(prop.LinkedPropertyName) Then
          names.Add(prop.LinkedPropertyName)
        End If
      Next
      Return names
    End Function

    ''' <summary>
    ''' Each placeholder [{Name}] matching a business property is rewritten to
    ''' [{ResultSet.main.Name}] and Name is added once to fields, so the main query selects it. For
    ''' example, [{Company_ID}] becomes [{ResultSet.main.Company_ID}] and Company_ID joins fields.
    ''' </summary>
    Private Function ExtractSQLProperties(sql As String, boi As BusinessObjectInfo, fields As List(Of String)) As String
      For i = 0 To boi.PropertyInfos.Count - 1
        Dim prop = boi.PropertyInfos(i)
        Dim name = "[{" & prop.Name & "}]"
        If sql.Contains(name) Then
          If Not fields.Contains(prop.Name) Then fields.Add(prop.Name)
          sql = sql.Replace(name, "[{ResultSet.main." & prop.Name & "}]")
        End If
      Next
      Return sql
    End Function

    ''' <summary>
    ''' Rewrites every SQL text of the panel in place and returns the main-query fields they
    ''' reference.
    ''' </summary>
    Private Function GetSQLProperties(boi As BusinessObjectInfo, props As SQLProperties) As List(Of String)
      Dim fields As New List(Of String)

      ' Keys are copied first so values can be reassigned without enumerating the collection being
      ' changed.
      Dim propNames As New List(Of String)
      For Each key In props.Keys
        propNames.Add(key)
      Next

      For Each propName In propNames
        props(propName) = ExtractSQLProperties(props(propName), boi, fields)
      Next

      Return fields
    End Function

    ''' <summary>
    ''' Builds the queries for one definition: a main query selecting every field the panels need
    ''' from the item's joined tables, one sqlprops:key query per SQL property and one relationsN
    ''' query per data table. Data tables are numbered in panel order from relations1, and
    ''' FillParams counts them the same way to find each table's result.
    ''' </summary>
    Private Function PrepareQueries(ItemID As Long, tt As TooltipXML) As Dictionary(Of String, String)
      Dim queries As New Dictionary(Of String, String)
      Dim fields As New List(Of String)

      Dim boi = Portal.GetItemBusinessObjectInfo(ItemID)
      Dim relationsCount As Integer = 1

      queries("main") = ""
      For Each panel In tt.Panels
        Select Case True
          Case TypeOf panel Is Caption
            Dim captionPanel = DirectCast(panel, Caption)
            For Each pn In captionPanel.PropertyList
              AddField(fields, pn)
            Next
          Case TypeOf panel Is Text
            Dim textPanel = DirectCast(panel, Text)
            AddField(fields, textPanel.PropertyName)
          Case TypeOf panel Is Image
            Dim img = DirectCast(panel, Image)
            AddField(fields, img.PropertyName)
          Case TypeOf panel Is Properties
            Dim props = DirectCast(panel, Properties)
            AddRange(fields, GetProperties(tt, props))
          Case TypeOf panel Is SQLProperties
            Dim props = DirectCast(panel, SQLProperties)
            AddRange(fields, GetSQLProperties(boi, props))

            For Each key In props.Keys
              ' Each SQL property gets its own query, after GetSQLProperties rewrote its
              ' placeholders, passed through the start item's ReplaceSQL.
              queries("sqlprops:" & key) = Portal.Application.StartItem.ReplaceSQL(props(key), True, Nothing, False)
            Next
          Case TypeOf panel Is DataTable
            Dim dt = DirectCast(panel, DataTable)

            ' Columns of the related rows: ID and BOID columns first, then the table's properties,
            ' duplicates dropped by AddField.
            Dim dtfields As New List(Of String)
            AddField(dtfields, dt.IDColumn)
            AddField(dtfields, dt.BOIDColumn)
            AddRange(dtfields, GetProperties(dt.Properties))

            ' Placeholders in the table's SQL are redirected to the main result set and added to
            ' the main fields, so the main query provides them.
            Dim sql = ExtractSQLProperties(dt.SQL, boi, fields)
            queries("relations" & relationsCount) = ReplaceQuery(sql, dtfields, dt.Limit)
            relationsCount = relationsCount + 1
        End Select
      Next

      If fields.Count > 0 Then
        ' The trailing WHERE Item_ID = is left open; GetData appends the item ID when the script
        ' is built.
        Dim q = "SELECT * FROM " & boi.GetSQLTablesJoined() & " WHERE Item_ID = "
        queries("main") = ReplaceQuery(q, fields)
      Else
        ' With no fields there is no main query at all, and GetData adds none.
        queries.Remove("main")
      End If

      Return queries
    End Function

    ''' <summary>
    ''' Replaces each SELECT * in sql with an explicit column list, with TOP n when limit is
    ''' positive, then applies ReplaceSQL and trims. For example, props Name and City with limit 5
    ''' turn SELECT * FROM t into SELECT TOP 5 Name, City, a line break, then FROM t.
    ''' </summary>
    Private Function ReplaceQuery(sql As String, props As List(Of String), Optional limit As Integer = 0) As String
      Dim query As New System.Text.StringBuilder("SELECT ")
      If limit > 0 Then query.AppendFormat("TOP {0} ", limit)
      If props IsNot Nothing AndAlso props.Count > 0 Then
        query.AppendLine(String.Join(", ", props.ToArray()))
      End If
      Return Portal.Application.StartItem.ReplaceSQL(sql.Replace("SELECT *", query.ToString()), True, Nothing, False).Trim()
    End Function

    ''' <summary>
    ''' Keeps lists free of duplicates; List.Contains uses default string equality, so the
    ''' comparison is case-sensitive.
    ''' </summary>
    Private Sub AddField(target As List(Of String), value As String)
      If Not target.Contains(value) Then target.Add(value)
    End Sub

    Private Sub AddRange(target As List(Of String), value As List(Of String))
      For Each item In value
        AddField(target, item)
      Next
    End Sub

    ''' <summary>
    ''' Adds every prepared query to one script and runs it once, returning all results keyed by
    ''' query name.
    ''' </summary>
    Private Function GetData(ItemID As Long, def As Definition) As ResultSet
      Dim boid = Portal.GetItemBOID(ItemID)

      Dim dbScript = Portal.CreateDBScript()
      For Each kvp In def.Queries
        If kvp.Key = "main" Then
          'Only the main query can use the IDs not present in item lines on right click
          dbScript.AddSelect("main", def.Queries.Item("main") & ItemID)
        ElseIf kvp.Key.StartsWith("sqlprops:") Then
          ' SQL properties are added with AddSelectFirstOf, and GetPropertyValue later reads them
          ' by the same sqlprops key as a single value.
          dbScript.AddSelectFirstOf(kvp.Key, kvp.Value)
        Else
          dbScript.AddSelect(kvp.Key, kvp.Value)
        End If
      Next kvp

      Return dbScript.Execute()
    End Function

    ''' <summary>
    ''' Maps left, right and center (any case) to the Middle variants; other text must name a
    ''' ContentAlignment member, matched ignoring case. Unparsable or Nothing input is logged and
    ''' yields MiddleCenter.
    ''' </summary>
    Private Function GetAlignmentFromString(align As String) As ContentAlignment
      Try
        Select Case align.ToLower(Globalization.CultureInfo.InvariantCulture)
          Case "left"
            align = "MiddleLeft"
          Case "right"
            align = "MiddleRight"
          Case "center"
            align = "MiddleCenter"
        End Select

        Return CType([Enum].Parse(GetType(ContentAlignment), align, True), ContentAlignment)
      Catch ex As Exception
        Portal.Trace.Log(ex, Me)
      End Try

      Return ContentAlignment.MiddleCenter
    End Function

    ''' <summary>
    ''' Keeps count minus 3 characters and adds an ellipsis so the result is exactly count long. For
    ''' example, count 10 turns Hello wonderful (15 chars) into Hello w...; strings no longer than
    ''' count are returned unchanged.
    ''' </summary>
    Private Shared Function TruncateString(str As String, count As Integer) As String
      If str.Length > count Then
        Return str.Substring(0, count - 3) & "..."
      Else
        Return str
      End If
    End Function

    ''' <summary>
    ''' BW2 HTML strings become plain text, formattable values use formatPattern, then lines are
    ''' split, empty lines dropped if RemoveEmptyLines, cut to LimitLines, rejoined with CRLF and
    ''' cut to LimitChars. For example, a LF LF b LF c with RemoveEmptyLines and LimitLines 2
    ''' becomes a CRLF b.
    ''' </summary>
    Private Shared Function FormatString(o As Object, prop As TextBase, formatPattern As String) As String
      If TypeOf o Is String Then
        If FormattedTextConverter.IsBw2Html(o) Then
          o = FormattedTextConverter.Html2Text(o)
        End If
      End If

      Dim value As String
      If Not String.IsNullOrEmpty(formatPattern) AndAlso TypeOf o Is IFormattable Then
        value = Format(o, formatPattern)
      Else
        value = o.ToString()
      End If

      ' CRLF is listed first so a Windows line break counts as one separator instead of a CR and
      ' an LF producing an extra empty line.
      Dim lines As New List(Of String)(value.Split(New String() {vbCrLf, vbCr, vbLf}, StringSplitOptions.None))

      If prop.RemoveEmptyLines Then
        Dim i = 0
        While i < lines.Count
          If lines.Item(i).Length = 0 Then
            lines.RemoveAt(i)
          Else
            i = i + 1
          End If
        End While
      End If

      If prop.LimitLines > 0 AndAlso lines.Count > prop.LimitLines Then
        lines.RemoveRange(prop.LimitLines, lines.Count - prop.LimitLines)
      End If
      value = String.Join(vbCrLf, lines.ToArray())

      ' Truncation runs after rejoining, so each CRLF counts as two characters toward LimitChars.
      If prop.LimitChars > 0 Then
        value = TruncateString(value, prop.LimitChars)
      End If

      Return value
    End Function

    ''' <summary>
    ''' Reads the table row value when there is no result set or the table's Columns(name) result
    ''' holds; otherwise falls back to the single value of the sqlprops query of that name. A value
    ''' found in neither is logged and returns Nothing.
    ''' </summary>
    Private Function GetPropertyValue(rs As ResultSet, t As Table, rowIdx As Integer, name As String, boi As BusinessObjectInfo) As Object
      If rs Is Nothing OrElse t.Columns(name) Then
        Return t.GetValue(rowIdx, name)
      ElseIf rs.HasData("sqlprops:" & name) Then
        Return rs.GetValue("sqlprops:" & name)
      Else
        Portal.Trace.Log("[Tooltip] Cannot find value for " & name & " in " & boi.CurrentCaption, Me)
        Return Nothing
      End If
    End Function

    ''' <summary>
    ''' One header cell per data-table property: BOID, flag and priority columns get icons by name
    ''' suffix, all others a translated caption with no solution GUID; alignment defaults to
    ''' MiddleCenter.
    ''' </summary>
    Private Function BuildHeader(dt As DataTable) As List(Of TooltipComponent.Panels.Table.HeaderCell)
      Dim header As New List(Of TooltipComponent.Panels.Table.HeaderCell)
      For Each prop In dt.Properties.Items
        Dim cell As TooltipComponent.Panels.Table.HeaderCell

        Select Case True
            'Is it a BOID column?
          Case prop.PropertyName.EndsWith("_BOID")
            Dim img As System.Drawing.Image = Portal.Images.GetImage("table_columnheader_objecttype")
            cell = New TooltipComponent.Panels.Table.HeaderCell(img)
          Case prop.PropertyName.EndsWith("_Flag_Dimension_ID")
            Dim img As System.Drawing.Image = Portal.Images.GetImage("table_columnheader_flag")
            cell = New TooltipComponent.Panels.Table.HeaderCell(img)
          Case prop.PropertyName.EndsWith("_Priority_Dimension_ID")
            Dim img As System.Drawing.Image = Portal.Images.GetImage("table_columnheader_priority")
            cell = New TooltipComponent.Panels.Table.HeaderCell(img)
          Case Else
            cell = New TooltipComponent.Panels.Table.HeaderCell(Portal.Translation.GetFieldCurrentCaption(prop.HeaderCaption, ""))
        End Select

        If prop.Align <> "" Then
          cell.Alignment = GetAlignmentFromString(prop.Align)
        Else
          cell.Alignment = ContentAlignment.MiddleCenter
        End If

        header.Add(cell)
      Next
      Return header
    End Function

    ''' <summary>
    ''' Item_ID is translated to the ID column of the first table in the semicolon-separated Tables
    ''' string before the lookup; unknown names give Nothing.
    ''' </summary>
    Private Function GetPropertyInfo(boi As BusinessObjectInfo, pn As String) As PropertyInfo
      If pn = "Item_ID" Then
        Dim tablesArray = boi.Tables.Split(";"c)
        pn = Portal.ConfigurationInfo.GetTableInfo(tablesArray(0)).IDColumn
      End If

      If boi.PropertyInfos.KeyExists(pn) Then
        Return boi.PropertyInfos(pn)
      End If
      Return Nothing
    End Function

    ''' <summary>
    ''' Nothing and empty text are empty; for known properties an ID of 0 or an unset date (Nothing,
    ''' i.e. DateTime.MinValue) is empty too. Other values of known properties, and non-empty values
    ''' of unknown ones, count as present.
    ''' </summary>
    Private Function IsValueEmpty(value As Object, boi As BusinessObjectInfo, prop As [Property]) As Boolean
      If value Is Nothing Then Return True
      If String.IsNullOrEmpty(value) Then Return True

      If boi.PropertyInfos.KeyExists(prop.PropertyName) Then
        Dim result As Boolean = False

        Select Case boi.PropertyInfos(prop.PropertyName).DataType
          Case BusinessProperty.BusinessPropertyDataTypeEnum.tID
            result = (CLng(value) = 0)
          Case BusinessProperty.BusinessPropertyDataTypeEnum.tDate
            result = (CDate(value) = Nothing)
        End Select

        Return result
      End If

      Return False
    End Function

    ''' <summary>
    ''' Business solution of the item being filled; set by FillParams and used by FillCaption and
    ''' FillProperties for translations, so those must run after it.
    ''' </summary>
    Private SolutionGUID As String = ""

    ''' <summary>
    ''' Turns a definition into panel parameters in panel order. Data comes from preloadedResultSet
    ''' when given, otherwise from one GetData call. Any exception is logged and an error text panel
    ''' is appended after whatever panels were already added.
    ''' </summary>
    Private Sub FillParams(params As List(Of Object), def As Definition, ItemID As Long, Optional preloadedResultSet As ResultSet = Nothing)
      Dim boid = Portal.GetItemBOID(ItemID)
      Dim boi = Portal.ConfigurationInfo.BusinessObjectInfos(boid)
      Dim relationsCount As Integer = 1
      SolutionGUID = boi.BusinessSolutionGUID

      Try
        Dim rs = preloadedResultSet
        If rs Is Nothing Then rs = GetData(ItemID, def)
        ' SQLProperties panels add no panel of their own; their values surface through
        ' GetPropertyValue inside property panels.
        For Each panel In def.Tooltip.Panels
          Select Case True
            Case TypeOf panel Is Caption
              FillCaption(params, panel, rs)
            Case TypeOf panel Is Image
              FillImage(params, panel, rs)
            Case TypeOf panel Is Text
              FillText(params, panel, rs)
            Case TypeOf panel Is Properties
              FillProperties(params, panel, rs, boi)
            Case TypeOf panel Is DataTable
              Dim dt = CType(panel, DataTable)
              If dt.Caption IsNot Nothing Then
                ' A data table's caption is shown only when its relations query returned rows;
                ' relationsCount must advance exactly as in PrepareQueries.
                If rs.GetRowCount("relations" & relationsCount) > 0 Then
                  FillCaption(params, dt.Caption, rs)
                End If
              End If
              FillDataTable(params, dt, rs.GetTable("relations" & relationsCount))
              relationsCount = relationsCount + 1
          End Select
        Next
      Catch ex As Exception
        Portal.Trace.Log(ex, Me)

        params.Add(New TooltipComponent.Panels.Text.Params("Error getting data..."))
      End Try
    End Sub

    ''' <summary>
    ''' Caption text comes from the translated CaptionKey first, else from PropertyFormat with each
    ''' [{name}] placeholder replaced by the main row's value, else a fixed notice.
    ''' </summary>
    Private Sub FillCaption(params As List(Of Object), captionPanel As Caption, rs As ResultSet)
      Dim captionParams As New TooltipComponent.Panels.Caption.Params()

      If captionPanel.PictureKey IsNot Nothing Then
        ' Cloned so the panel gets its own Icon instance rather than the one returned by the image
        ' store.
        captionParams.Icon = DirectCast(Portal.Images.GetIcon(captionPanel.PictureKey).Clone(), Icon)
      End If

      If captionPanel.CaptionKey IsNot Nothing Then
        captionParams.Caption = Portal.Translation.GetFieldCurrentCaption(captionPanel.CaptionKey, SolutionGUID)
      ElseIf captionPanel.PropertyFormat IsNot Nothing Then
        Dim sb As New System.Text.StringBuilder(captionPanel.PropertyFormat)
        For Each pn In captionPanel.PropertyList
          sb.Replace("[{" & pn & "}]", CStr(rs.GetValue("main", pn)))
        Next
        captionParams.Caption = sb.ToString().Trim()
      Else
        captionParams.Caption = "[ Invalid caption definition ]"
      End If

      captionParams.Padding = captionPanel.Padding
      params.Add(captionParams)
    End Sub

    Private Shared Sub FillImage(params As List(Of Object), img As Image, rs As ResultSet)
      Dim data As Byte() = rs.GetValue("main", img.PropertyName)
      If data IsNot Nothing Then
        ' The MemoryStream is left open because GDI+ images created from a stream need that stream
        ' for the image's lifetime.
        Dim imageParams As New TooltipComponent.Panels.ImagePanel.Params(System.Drawing.Image.FromStream(New IO.MemoryStream(data)))
        imageParams.Padding = img.Padding
        params.Add(imageParams)
      End If
    End Sub

    ''' <summary>
    ''' Text is formatted without a pattern; a result of zero length adds no panel. MaxWidth 50 is
    ''' passed to the panel as is.
    ''' </summary>
    Private Shared Sub FillText(params As List(Of Object), textPanel As Text, rs As ResultSet)
      Dim value As String = rs.GetValue("main", textPanel.PropertyName)
      value = FormatString(value, textPanel, Nothing)

      If value.Length > 0 Then
        Dim textParams As New TooltipComponent.Panels.Text.Params(value)
        textParams.Padding = textPanel.Padding
        textParams.MaxWidth = 50

        params.Add(textParams)
      End If
    End Sub

    ''' <summary>
    ''' Two-column table of translated caption and value for each non-empty property of the main
    ''' row; no panel is added if every value is empty.
    ''' </summary>
    Private Sub FillProperties(params As List(Of Object), props As Properties, rs As ResultSet, boi As BusinessObjectInfo)
      Dim cells As New TooltipComponent.Panels.Table.CellsCollection()

      Dim t = rs.GetTable("main")

      For Each prop In props.Items
        Dim value = GetPropertyValue(rs, t, 0, prop.PropertyName, boi)
        If IsValueEmpty(value, boi, prop) Then Continue For

        Dim row As New List(Of TooltipComponent.Panels.Table.Cell)

        Dim captionText As String

        'Is the caption from dictionary?
        If prop.CaptionKey <> "" Then
          captionText = Portal.Translation.GetFieldCurrentCaption(prop.CaptionKey, SolutionGUID)
        Else
          captionText = Portal.Translation.GetFieldCurrentCaption(prop.PropertyName, SolutionGUID)
        End If

        row.Add(New TooltipComponent.Panels.Table.Cell(captionText))
        row.Add(GetTableCell(t, 0, prop, boi, rs))
        cells.Add(row)
      Next

      If cells.Count > 0 Then
        Dim propertiesParams As New TooltipComponent.Panels.Table.Params(cells)
        ' Array.Clone is shallow, so these styles are the same objects as m_Columns.
        propertiesParams.Styles = New List(Of TooltipComponent.Panels.Table.ColumnStyle)(CType(m_Columns.Clone(), TooltipComponent.Panels.Table.ColumnStyle()))
        propertiesParams.Padding = props.Padding

        If props.CaptionWidth > 0 Then
          propertiesParams.AutoSizeColumns = False
          ' The caption style is cloned again before editing so a fixed CaptionWidth does not
          ' alter the template used by later panels.
          propertiesParams.Styles(0) = CType(m_Columns(0).Clone(), TooltipComponent.Panels.Table.ColumnStyle)
          propertiesParams.Styles(0).AutoSize = False
          propertiesParams.Styles(0).Width = props.CaptionWidth
        End If

        params.Add(propertiesParams)
      End If
    End Sub

    ''' <summary>
    ''' One table row per related row; each row's BOID column picks the business object info used to
    ''' render its cells. Header cells are built only when EnableHeader is set.
    ''' </summary>
    Private Sub FillDataTable(params As List(Of Object), dt As DataTable, t As Table)
      Dim cells As New TooltipComponent.Panels.Table.CellsCollection()

      Dim header As List(Of TooltipComponent.Panels.Table.HeaderCell) = Nothing
      If dt.EnableHeader Then
        header = BuildHeader(dt)
      End If

      For rowIdx As Integer = 0 To t.RowCount - 1
        Dim row As New List(Of TooltipComponent.Panels.Table.Cell)
        Dim boid As Long = t.GetValue(rowIdx, dt.BOIDColumn)
        Dim boi As BusinessObjectInfo = Portal.ConfigurationInfo.BusinessObjectInfos(boid)

        For Each prop In dt.Properties.Items
          row.Add(GetTableCell(t, rowIdx, prop, boi, Nothing))
        Next
        cells.Add(row)
      Next

      If cells.Count > 0 Then
        Dim relationsParams As New TooltipComponent.Panels.Table.Params(cells)
        relationsParams.Styles = New List(Of TooltipComponent.Panels.Table.ColumnStyle)()

        If dt.Border Then
          relationsParams.CellBorderStyle = TableLayoutPanelCellBorderStyle.Single
        Else
          relationsParams.CellBorderStyle = TableLayoutPanelCellBorderStyle.None
        End If

        relationsParams.Padding = dt.Properties.Padding
        relationsParams.CellPadding = New Padding(1)

        relationsParams.Header = header

        For columnIdx As Integer = 0 To dt.Properties.Items.Length - 1
          relationsParams.Styles.Add(New TooltipComponent.Panels.Table.ColumnStyle())

          If dt.Properties.Items.ElementAt(columnIdx).Align <> "" Then
            relationsParams.Styles(columnIdx).Alignment = GetAlignmentFromString(dt.Properties.Items(columnIdx).Align)
          Else
            relationsParams.Styles(columnIdx).Alignment = ContentAlignment.MiddleCenter
          End If

          ' Any column with a fixed width turns off auto-sizing for the whole table.
          If dt.Properties.Items(columnIdx).Width > 0 Then
            relationsParams.Styles(columnIdx).AutoSize = False
            relationsParams.Styles(columnIdx).Width = dt.Properties.Items(columnIdx).Width

            relationsParams.AutoSizeColumns = False
          End If
        Next

        params.Add(relationsParams)
      End If
    End Sub

    ''' <summary>
    ''' Builds the hover region in the control's client coordinates joining the item bounds with the
    ''' tooltip window, so the pointer can travel from item to tooltip. Bottom anchor uses a polygon
    ''' over both rectangles; right anchor traces the item top, a hook toward the tooltip, the
    ''' tooltip's right and bottom edges, and a Bezier curve back to the item's bottom-left. For
    ''' other anchors the path has no area.
    ''' </summary>
    Private Function GetTooltipPath() As GraphicsPath
      Dim misplacedTooltipBounds As Rectangle = Me.CurrentControl.RectangleToClient(Me.Rectangle)
      Dim currentMousePosition As Point = Me.CurrentControl.PointToClient(Cursor.Position)

      Dim tooltipPath As New GraphicsPath()
      tooltipPath.StartFigure()

      If Anchor = TooltipComponent.AnchorStyle.Bottom Then
        tooltipPath.AddPolygon(New Point() {
                        New Point(Me.m_Bounds.X, Me.m_Bounds.Bottom),
                        New Point(Me.m_Bounds.X, Me.m_Bounds.Y),
                        New Point(Me.m_Bounds.Right, Me.m_Bounds.Y),
                        New Point(Me.m_Bounds.Right, Me.m_Bounds.Bottom),
                        New Point(misplacedTooltipBounds.Right, misplacedTooltipBounds.Y),
                        New Point(misplacedTooltipBounds.Right, misplacedTooltipBounds.Bottom),
                        New Point(misplacedTooltipBounds.Left, misplacedTooltipBounds.Bottom),
                        New Point(misplacedTooltipBounds.Left, misplacedTooltipBounds.Top)
                        })
      ElseIf Anchor = TooltipComponent.AnchorStyle.Right Then
        Dim tooltipWidth As Integer = Me.m_Bounds.Right

        tooltipPath.AddLine(Me.m_Bounds.X, Me.m_Bounds.Top, Me.m_Bounds.Right, Me.m_Bounds.Top) ' top

        If misplacedTooltipBounds.Right > Me.m_Bounds.Right Then
          ' The hook reaches at most 100 px right of the item. For example, item right 200 and
          ' tooltip right 450 give a hook end x of 300.
          tooltipWidth += Math.Min(100, misplacedTooltipBounds.Right - Me.m_Bounds.Right)
        End If

        ' The hook ends one pixel above the tooltip top, but never below the item's bottom edge.
        tooltipPath.AddLine(Me.m_Bounds.Right, Me.m_Bounds.Top, tooltipWidth, Math.Min(m_Bounds.Bottom, misplacedTooltipBounds.Top - 1)) ' hook
        tooltipPath.AddLine(misplacedTooltipBounds.Right, misplacedTooltipBounds.Top - 1, misplacedTooltipBounds.Right, misplacedTooltipBounds.Bottom) ' righty
        tooltipPath.AddLine(misplacedTooltipBounds.Right, misplacedTooltipBounds.Bottom, misplacedTooltipBounds.X, misplacedTooltipBounds.Bottom) ' bottom

        tooltipPath.AddBezier(
                      CSng(misplacedTooltipBounds.X), CSng(misplacedTooltipBounds.Bottom - (misplacedTooltipBounds.Height / 2)), ' start point
                      CSng(misplacedTooltipBounds.X), CSng(m_Bounds.Bottom + ((misplacedTooltipBounds.Bottom - Me.m_Bounds.Bottom) / 3)), ' start control point
                      CSng(misplacedTooltipBounds.X - ((misplacedTooltipBounds.X - m_Bounds.X) / 3)), CSng(m_Bounds.Bottom), ' end control point
                      CSng(m_Bounds.X), CSng(m_Bounds.Bottom)) ' end point
      End If

      tooltipPath.CloseFigure()

      Return tooltipPath
    End Function


    ''' <summary>
    ''' For right-anchored tooltips: if the pointer is left of the computed spot, X is pulled back
    ''' to at most the item's right edge on screen; otherwise it moves 10 px left. Both cases move 5
    ''' px down.
    ''' </summary>
    Protected Overrides Function GetLocation(position As Point) As Point
      Dim mouse As Point = Cursor.Position
      position = MyBase.GetLocation(position)

      If Anchor = TooltipComponent.AnchorStyle.Right Then
        If mouse.X < position.X Then
          Dim tt As Rectangle = m_CurrentControl.RectangleToScreen(Me.m_Bounds)
          If position.X > tt.Right Then position.X = tt.Right
        Else
          position.X -= 10
        End If
        position.Y += 5
      End If

      Return position
    End Function

    Private m_CurrentRegion As GraphicsPath

    ''' <summary>
    ''' Each show rebuilds the hover region, clears the entered-tooltip flag and restarts the
    ''' closing timer.
    ''' </summary>
    Protected Overrides Sub OnShow()
      If m_CurrentRegion IsNot Nothing Then m_CurrentRegion.Dispose()
      m_CurrentRegion = GetTooltipPath()
      m_mouseInTooltip = False

      If m_ClosingTimer.Enabled Then m_ClosingTimer.Stop()
      m_ClosingTimer.Start()

      ' Solution developers holding left Alt get the hover region drawn in red on the control; the
      ' flag makes Hide refresh the control to erase it.
      If Portal.User.IsSolutionDeveloper AndAlso (GetAsyncKeyState(System.Windows.Forms.Keys.LMenu) And &H8000S) <> 0 Then
        Using g = CurrentControl.CreateGraphics()
          g.DrawPath(System.Drawing.Pens.Red, m_CurrentRegion)
        End Using
        m_DrawTooltipPath = True
      Else
        m_DrawTooltipPath = False
      End If

    End Sub

    ''' <summary>
    ''' Set once the pointer has entered the tooltip rectangle since the last show; after that,
    ''' leaving the rectangle hides even inside the hover region.
    ''' </summary>
    Private m_mouseInTooltip As Boolean = False
    Private m_DrawTooltipPath As Boolean = False

    ''' <summary>
    ''' Returns True when it hid the tooltip: when the host control is disposed, when no region
    ''' exists, when the pointer left the tooltip after entering it, or when it is outside the hover
    ''' region. With no host control it does nothing.
    ''' </summary>
    Protected Overrides Function AutoHide() As Boolean
      If CurrentControl Is Nothing Then Return False

      If CurrentControl.IsDisposed Then
        Hide()
        Return True
      End If

      Dim currentMousePosition As Point = CurrentControl.PointToClient(Cursor.Position)
      Dim misplacedTooltipBounds As Rectangle = Me.CurrentControl.RectangleToClient(Me.Rectangle)

      'if the cursor has been within tooltip boundaries since the show, flag it as 'in the toolip'
      If misplacedTooltipBounds.Contains(currentMousePosition) Then m_mouseInTooltip = True

      'if we get out of the tooltip region or out of the control, hide it
      If m_CurrentRegion Is Nothing OrElse (m_mouseInTooltip AndAlso Not misplacedTooltipBounds.Contains(currentMousePosition)) OrElse Not m_CurrentRegion.IsVisible(currentMousePosition) Then
        Hide()
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Handlers and the timer are stopped before the base hide so nothing keeps polling; a queued
    ''' request is replayed only after the base hide, and the queue is cleared once that call
    ''' returns.
    ''' </summary>
    Public Shadows Sub Hide()
      CancelTimers()

      If m_CurrentRegion IsNot Nothing Then m_CurrentRegion.Dispose()
      m_CurrentRegion = Nothing

      If m_DrawTooltipPath AndAlso IsCurrentControlValid Then
        CurrentControl.Refresh()
        m_DrawTooltipPath = False
      End If

      RemoveMouseHandlers()

      If m_ClosingTimer.Enabled Then m_ClosingTimer.Stop()
      MyBase.Hide()

      If m_CachedTooltip.Count > 0 Then
        Dim cachedControl As Control = DirectCast(m_CachedTooltip(0), Control)
        Dim ItemID As Long = CLng(m_CachedTooltip(1))
        Dim DefaultText As String = CStr(m_CachedTooltip(2))
        Dim Bounds As Rectangle = CType(If(m_CachedTooltip(3), New Rectangle), Rectangle)
        Dim xml As String = CStr(m_CachedTooltip(4))

        TriggerShow(cachedControl, ItemID, DefaultText, Bounds, xml)

        m_CachedTooltip.Clear()
      End If
    End Sub

    ''' <summary>
    ''' Hides now if AutoHide decides so; otherwise subscribes to mouse moves so a later move can
    ''' hide it.
    ''' </summary>
    Public Sub TryHide()
      CancelTimers()

      If AutoHide() Then Return

      If CurrentControl IsNot Nothing Then
        AddMouseMoveHandler()
      End If
    End Sub

    ''' <summary>
    ''' Shows preset panel parameters: Show uses m_Params as is and skips definition lookup.
    ''' </summary>
    Public Overloads Sub TriggerShow(control As Control, params As Object, Bounds As Rectangle)
      m_Params = params
      m_Bounds = Bounds
      MyBase.TriggerShow(control, params)
    End Sub

    ''' <summary>
    ''' While a tooltip is still shown and AutoHide keeps it, the request is queued in
    ''' m_CachedTooltip and mouse moves are watched so Hide can replay it. Otherwise XML given here
    ''' becomes a one-off definition; without XML the business object's ToolTipXML is parsed and
    ''' cached when no entry with a current version exists.
    ''' </summary>
    Public Overloads Sub TriggerShow(control As Control, ItemID As Long, DefaultText As String, Bounds As Rectangle, Optional xml As String = Nothing)
      Try
        If CurrentControl IsNot Nothing AndAlso Not AutoHide() Then
          AddMouseMoveHandler()
          m_CachedTooltip.AddRange({control, ItemID, DefaultText, Bounds, xml})
          Return
        End If

        Try
          m_Params = Nothing
          m_ItemID = ItemID
          m_DefaultText = DefaultText
          m_Bounds = Bounds

          m_TempDefinition = Nothing
          If Not String.IsNullOrEmpty(xml) Then
            m_TempDefinition = LoadXMLDefinition(ItemID, xml)
            m_TempDefinition.Version = 0
          Else
            Dim boid = Portal.GetItemBOID(m_ItemID)

            If Not CachedDefinitionValid(boid) Then
              Dim boi = Portal.GetItemBusinessObjectInfo(ItemID)
              Dim def As Definition = LoadXMLDefinition(m_ItemID, boi.ToolTipXML)
              If def IsNot Nothing Then
                def.Version = boi.Version
                ' Stored under the business object ID through the indexer, replacing any older
                ' entry.
                m_CachedDefinitions(boi.ID) = def
              End If
            End If
          End If

          MyBase.TriggerShow(control, CObj(ItemID), Point.Empty)
        Catch ex As Exception
          ' A failed preparation leaves m_ItemID at 0 after logging; the outer Catch discards any
          ' other exception.
          m_ItemID = 0
          Portal.Trace.Log(ex, Me)
        End Try
      Catch
      End Try
    End Sub

    ''' <summary>
    ''' Entries whose version is below the business object's configured version are removed so they
    ''' get reparsed. For example, cached version 3 against configured version 4 returns False and
    ''' drops the entry.
    ''' </summary>
    Private Function CachedDefinitionValid(boid As Long) As Boolean
      If m_CachedDefinitions.ContainsKey(boid) Then
        If m_CachedDefinitions(boid).Version < Portal.ConfigurationInfo.BusinessObjectInfos(boid).Version Then
          m_CachedDefinitions.Remove(boid)
        Else
          Return True
        End If
      End If
      Return False
    End Function

    ''' <summary>
    ''' The params argument is ignored: panels come from m_Params, else the temporary or cached
    ''' definition, else the item's medium text from the portal cache, else the default text. The
    ''' tooltip is shown only if the pointer is still inside m_Bounds; otherwise pending timers are
    ''' cancelled.
    ''' </summary>
    Public Overloads Overrides Sub Show(control As Control, [params] As Object, position As Point)
      If CurrentControl IsNot Nothing Then Return

      Dim l As New List(Of Object)

      If control.IsDisposed Then
        Return
      End If
      [params] = Nothing
      If m_Params IsNot Nothing Then
        [params] = m_Params
      Else
        Try
          If m_TempDefinition IsNot Nothing Then
            FillParams(l, m_TempDefinition, m_ItemID)
          ElseIf m_CachedDefinitions.ContainsKey(Portal.GetItemBOID(m_ItemID)) Then
            FillParams(l, m_CachedDefinitions(Portal.GetItemBOID(m_ItemID)), m_ItemID)
          ElseIf Portal.Cache.IsCached(m_ItemID) Then
            l.Add(New TooltipComponent.Panels.Text.Params(Portal.Cache.GetItemTextMedium(m_ItemID)))
          Else
            l.Add(New TooltipComponent.Panels.Text.Params(m_DefaultText))
          End If
        Catch ex As InvalidCastException
          ' An invalid cast while filling is shown as its message rather than propagated.
          l.Add(New TooltipComponent.Panels.Text.Params(ex.Message))
        End Try

        [params] = l.ToArray()
      End If

      Dim mousePosition As Point = control.PointToClient(Cursor.Position)
      If [params] IsNot Nothing AndAlso m_Bounds.Contains(mousePosition) Then
        MyBase.Show(control, [params], Point.Empty)
        ' Each show subscribes MouseLeave; RemoveMouseHandlers unsubscribes it on Hide.
        AddHandler control.MouseLeave, AddressOf ControlMouseLeave
      Else
        CancelTimers()
      End If


    End Sub

    ''' <summary>
    ''' MouseLeave also fires when the pointer moves onto a child control, so the screen position is
    ''' checked against the control's client area before hiding.
    ''' </summary>
    Private Sub ControlMouseLeave(sender As Object, e As EventArgs)
      If Me.Form.Visible AndAlso IsCurrentControlValid Then
        If Not CurrentControl.RectangleToScreen(CurrentControl.ClientRectangle).Contains(Cursor.Position) Then
          Hide()
        End If
      End If
    End Sub

    ''' <summary>
    ''' Prevents duplicate MouseMove subscriptions, which would call AutoHide several times per
    ''' move.
    ''' </summary>
    Private m_MouseMoveHandled As Boolean

    Private Sub AddMouseMoveHandler()
      If m_MouseMoveHandled Then Return
      If IsCurrentControlValid Then
        AddHandler CurrentControl.MouseMove, AddressOf OnControlMouseMove
        m_MouseMoveHandled = True
      End If
    End Sub

    ''' <summary>
    ''' RemoveHandler for a handler that is not attached does nothing, so MouseLeave is removed
    ''' without a flag check.
    ''' </summary>
    Private Sub RemoveMouseHandlers()
      If IsCurrentControlValid Then RemoveHandler CurrentControl.MouseLeave, AddressOf ControlMouseLeave
      If Not m_MouseMoveHandled Then Return
      If IsCurrentControlValid Then
        RemoveHandler CurrentControl.MouseMove, AddressOf OnControlMouseMove
        m_MouseMoveHandled = False
      End If
    End Sub

    Protected Sub OnControlMouseMove(sender As Object, e As MouseEventArgs)
      AutoHide()
    End Sub

    Protected Overrides Sub OnLinkClicked(sender As Object, e As TooltipComponent.Utils.LinkClickedEventArgs)
      MyBase.OnLinkClicked(sender, e)

      Dim bItem As BusinessItem = Nothing
      Try
        Dim clickedLink = DirectCast(e, Windows.Forms.LinkLabelLinkClickedEventArgs).Link
        Dim data = CStr(clickedLink.LinkData).Split(New Char() {":"c}, 2)
        Dim linkAction = CType([Enum].Parse(GetType(LinkActions), data(0)), LinkActions)
        Dim value = data(1)

        Select Case linkAction
          Case LinkActions.Email
            bItem = Portal.CreateEmail(value, Nothing)
            bItem.ShowDialog()
          Case LinkActions.OpenItem
            bItem = Portal.OpenItem(CLng(value), Nothing, Nothing)
            bItem.ShowDialog()
          Case LinkActions.Phone
            bItem = Portal.CreateItem("bb6f9add-944b-4594-9981-5a297a986902", False)
            bItem.Properties("Activity_To").Value = value
            bItem.ShowDialog()
          Case LinkActions.WebSite
            If Not value.StartsWith("http://") AndAlso Not value.StartsWith("https://") Then
              value = "http://" & value
            End If
            Process.Start(value)
        End Select
      Catch ex As Exception
        Portal.Trace.Log(ex, Me)
      Finally
        If bItem IsNot Nothing Then bItem.Close()
      End Try
    End Sub

    ''' <summary>
    ''' Timer ticks poll AutoHide so the tooltip closes even when the pointer leaves without raising
    ''' a mouse event on the host control.
    ''' </summary>
    Private Sub ClosingTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
      AutoHide()
    End Sub

    ''' <summary>
    ''' Stops polling once the host control is gone.
    ''' </summary>
    Protected Overrides Sub OnControlDisposed()
      MyBase.OnControlDisposed()
      If m_ClosingTimer.Enabled Then m_ClosingTimer.Stop()
    End Sub

  End Class

End Namespace
