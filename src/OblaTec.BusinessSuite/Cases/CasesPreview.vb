' Builds the HTML preview for a case in one of two modes: a details view (title, remark fields,
' attachment links, property rows, grouped additional relations) or a history view that merges
' recorded changes and linked emails into one time-ordered list. GetDefaultPreviewHTML picks the
' mode from ShowHistory, fills a DataSource and hands it to HtmlPreviewGenerator, then keeps the
' generated pictures in m_Images for GetEmbeddedPictures. A toolbar toggle is added only for
' support request cases; clicking it flips ShowHistory and calls OnServerEventItemUpdated for the
' current item. OnCreate must run first, since it creates the converter that AddRemark uses.
Imports OblaTec.BW2Browser.Infos
Imports OblaTec.BW2Browser.Tools
Imports OblaTec.BusinessSuite.Search
Imports Nortavex.Business.Cases
Imports Nortavex.Controls
Imports Nortavex.Controls.TextEditor.Services
Imports Nortavex.Utils

Namespace Cases

  ''' <summary>
  ''' Summary:
  '''   Defines the CasePreview list.
  ''' </summary>

  Public Class CasesPreview
    Inherits PreviewBase

    ''' <summary>
    ''' Used both as the menu key and its caption; OnMenuItemClickInternal compares the clicked key
    ''' against it.
    ''' </summary>
    Private Const SwitchBetweenDetailsAndHistory As String = "SwitchBetweenDetailsAndHistory"
    ''' <summary>
    ''' False selects the details view. GetDefaultPreviewHTML reads it on each call, so changing it
    ''' has no effect until the next generation.
    ''' </summary>
    Private ShowHistory As Boolean
    ''' <summary>
    ''' Pictures from the most recent generation; Nothing until GetDefaultPreviewHTML has produced a
    ''' preview.
    ''' </summary>
    Private m_Images As Dictionary(Of String, Byte())
    ''' <summary>
    ''' Created in OnCreate; AddRemark calls it for every non-blank, non-RTF remark, so a remark
    ''' added before OnCreate with such text would fail on Nothing.
    ''' </summary>
    Private m_VNextHtmlToPrimeHtmlConvertService As VNextHtmlToPrimeHtmlConvertService

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only stores the flag; the preview is not rebuilt here.
    ''' </summary>
    Public Sub SetShowHistory(value As Boolean)
      ShowHistory = value
    End Sub

    ''' <summary>
    '''  Initializes the preview.
    ''' </summary>
    Protected Overrides Sub OnCreate()
      MyBase.OnCreate()
      m_IgnoreItemRead = True
      m_VNextHtmlToPrimeHtmlConvertService = New VNextHtmlToPrimeHtmlConvertService
      ' Registered once here; OnFillPreviewToolbar only decides whether to place it on the
      ' toolbar.
      Menus.Add(SwitchBetweenDetailsAndHistory, SwitchBetweenDetailsAndHistory, "GenObjectHistory", "")
    End Sub

    ''' <summary>
    ''' docId is ignored: whatever the last GetDefaultPreviewHTML call produced is returned.
    ''' </summary>
    Protected Overrides Function GetEmbeddedPictures(docId As Long) As Dictionary(Of String, Byte())
      Return m_Images
    End Function

    Protected Overrides Sub OnFillPreviewToolbar(TB As OblaTec.BW2Browser.Controls.ToolBar, cell As Integer, Optional table As Table = Nothing)
      MyBase.OnFillPreviewToolbar(TB, cell, table)

      Dim boId As Long
      ' boId stays 0 when the table is Nothing or empty, so the toggle is not added in that case.
      If table IsNot Nothing AndAlso table.RowCount > 0 Then boId = CLng(table.GetValue(0, "Case_BOID"))
      If boId = Nortavex.Business.Constants.CustomerServices.Objects.SupportRequest.Id Then
        TB.Add(Menus(SwitchBetweenDetailsAndHistory), False, cell)
      End If
    End Sub

    Protected Overrides Sub OnMenuItemClickInternal(sender As MenuItem, Button As Windows.Forms.MouseButtons)
      MyBase.OnMenuItemClickInternal(sender, Button)
      ' The base handler runs first for every item; only the toggle key is handled here.
      If sender.Key = SwitchBetweenDetailsAndHistory Then
        'Switch between 
        ShowHistory = Not ShowHistory
        ' Passes the current item id so the flipped mode is used the next time the preview HTML is
        ' built.
        OnServerEventItemUpdated(m_id, Nothing)
      End If
    End Sub

    ''' <summary>
    ''' Adds one caption/value row; SuppressIf is passed through unchanged to GetPropertyValue.
    ''' </summary>
    Private Sub AddProperty(tData As HtmlPreviewGenerator.DataSource, table As Table, PropertyName As String, Optional SuppressIf As String = "")
      Try
        Dim value As String = GetPropertyValue(PropertyName, table.GetValue(PropertyName), False, SuppressIf)
        tData.Rows.Add(New HtmlPreviewGenerator.DataSourceRow(Me.GetCaptionByKey(PropertyName), value))
      Catch ex As Exception
        ' A failing property is logged and its row skipped, so the remaining properties are still
        ' added.
        Portal.Trace.Log(ex, "AppendProperty(" & PropertyName & ")", Me)
      End Try
    End Sub

    Private Sub AddTitle(tData As HtmlPreviewGenerator.DataSource, table As Table)
      Dim sb As New System.Text.StringBuilder()

      ' The recycle-bin header reads "number - subject (caption, date, user, reason)", with date,
      ' user and reason each appended only when set.
      If CBool(table.GetValue(0, "Case_RecycleBin")) Then
        sb.Append(CStr(table.GetValue("Case_Number")) & " - " & CStr(table.GetValue("Case_Subject")))
        sb.Append(" (").Append(Me.GetCaptionByKey("Activity_RecycleBin"))
        Dim recycleBinDate As Date = CDate(table.GetValue("Case_RecycleBinDate"))
        ' Date.MinValue stands for no recorded date and is left out.
        If recycleBinDate <> Date.MinValue Then
          sb.Append(", ").Append(Format(recycleBinDate, "Short Date"))
        End If
        Dim recycleBinUserId As Long = CLng(table.GetValue("Case_RecycleBin_User_ID"))
        ' A user id of 0 means no user and is left out.
        If recycleBinUserId <> 0 Then
          sb.Append(", ").Append(Portal.Cache.GetItemTextMedium(recycleBinUserId))
        End If
        Dim deleteReason As String = CStr(table.GetValue("Case_RecycleBin_DeleteReason"))
        If Not String.IsNullOrEmpty(deleteReason) Then
          sb.Append(", ").Append(deleteReason)
        End If
        sb.Append(")")
        tData.Header = sb.ToString()
      Else
        tData.Header = CStr(table.GetValue("Case_Number")) & " - " & CStr(table.GetValue("Case_Subject"))
      End If

      ' Subheader is the object type display value, followed by " / " and the case type only when
      ' the type is non-empty.
      Dim st As String = GetPropertyDisplayValue(table, "Case_Type_Dimension_ID", "")
      Dim boId As String = GetPropertyDisplayValue(table, "Case_BOID", "")
      If st <> "" Then
        boId &= " / " & st
      End If

      tData.SubHeader = boId
    End Sub

    Private Sub AddAttachmentLinks(ByRef tData As HtmlPreviewGenerator.DataSource)
      ' Links come from the children of the "CurrentAttachments" menu, and only while that menu is
      ' enabled.
      If Me.Menus("CurrentAttachments").Enabled Then
        Dim Attachments As New HtmlPreviewGenerator.AttachmentLinksDataSourceRow(Me.GetCaptionByKey("Documents"))
        For Each m As MenuItem In Me.Menus("CurrentAttachments").GetChildren()
          ' Keys must split into exactly three colon-separated parts; any other shape is skipped.
          ' The link uses part 2 before part 1.
          Dim split As String() = m.Key.Split(":"c)
          If split.Length = 3 Then
            Attachments.AddLink(m.CurrentCaption, "primeref://primeportal/" & Me.Portal.GUID & "/openitem/" & split(2) & "/" & split(1))
          End If
        Next
        tData.Rows.Add(Attachments)
      End If
    End Sub

    ''' <summary>
    ''' Groups related items by the medium text of their object type, one row per type, listing
    ''' display names sorted and deduplicated. Example: relations of type A named "Y", "X", "X" give
    ''' a single row "prefix A" with "X, Y".
    ''' </summary>
    Public Overridable Sub AddRelations(ByRef tData As HtmlPreviewGenerator.DataSource)
      Dim caption As String = ""

      If (m_tabItemsAdditionalRelations IsNot Nothing AndAlso m_tabItemsAdditionalRelations.RowCount > 0) Then
        Dim list As New SortedList

        ' Called before the loop because the loop reads Runtime_DisplayName, the target column
        ' named in this call.
        m_tabItemsAdditionalRelations.FullTranslate(Portal, "ItemAdditionalRelation_Related_Item_ID", "ItemAdditionalRelation_Related_Item_BOID", "Runtime_DisplayName", "Long")

        For i As Integer = 0 To m_tabItemsAdditionalRelations.RowCount - 1
          ' Rows whose related item id is 0 are skipped.
          If (CLng(m_tabItemsAdditionalRelations.GetValue(i, "ItemAdditionalRelation_Related_Item_ID")) <> 0) Then
            Dim boId As Long = CLng(m_tabItemsAdditionalRelations.GetValue(i, "ItemAdditionalRelation_Related_Item_BOID"))
            caption = CStr(m_tabItemsAdditionalRelations.GetValue(i, "Runtime_DisplayName"))
            Dim boCaption As String = Portal.Cache.GetItemTextMedium(boId)
            ' The SortedList indexer yields Nothing for a missing key, which triggers creating the
            ' inner list below.
            Dim caps As SortedList = CType(list(boCaption), SortedList)

            If caps Is Nothing Then
              caps = New SortedList
              list(boCaption) = caps
            End If
            ' Key and value are the same caption, so a repeated name collapses into one entry.
            caps(caption) = caption
          End If
        Next

        For Each boId As DictionaryEntry In list
          Dim caps As SortedList = CType(boId.Value, SortedList)

          Dim capList As String = ""
          For Each cap As DictionaryEntry In caps
            If capList <> "" Then capList &= ", "
            capList &= CStr(cap.Value)
          Next
          tData.Rows.Add(New HtmlPreviewGenerator.DataSourceRow(GetCaptionByKey("PreviewPrefixAdditionalRelations") & " " & CStr(boId.Key), capList))
        Next
      End If
    End Sub

    ''' <summary>
    ''' RTF text goes in unchanged as an RTF row; anything else becomes an HTML row. BW2 HTML is
    ''' first cut down to its body, has business item links replaced and is rewrapped in html/body
    ''' tags. Blank text skips picture extraction and conversion, giving an HTML row with no
    ''' pictures.
    ''' </summary>
    Private Sub AddRemark(ByRef tData As HtmlPreviewGenerator.DataSource, caption As String, text As String, appendEmpty As Boolean)
      Dim row As HtmlPreviewGenerator.DataSourceRow = Nothing
      Dim pictures As Dictionary(Of String, Byte()) = Nothing

      If Nortavex.Controls.FormattedTextConverter.IsRtf(text) Then
        row = New HtmlPreviewGenerator.RtfDataSourceRow(caption, text)
      Else
        If OblaTec.BW2Browser.Tools.FormattedTextConverter.IsBw2Html(text) Then
          text = OblaTec.BW2Browser.Tools.FormattedTextConverter.GetHtmlBody(text)
          text = "<html><body>" & ReplaceBusinessItemLinks(text) & "</body></html>"
        End If
        If Not String.IsNullOrWhiteSpace(text) Then
          Dim service As New Services.HtmlImageService(Me, Nothing, "GetServiceOrderImage")
          ' Pictures are taken from the text before the conversion on the next step.
          pictures = service.GetPictures(text)

          text = m_VNextHtmlToPrimeHtmlConvertService.Convert(text)
        End If
        row = New HtmlPreviewGenerator.HtmlDataSourceRow(caption, text, pictures)
      End If

      row.AppendEmpty = appendEmpty
      ' Every remark row is marked as separate from the following row.
      row.SeparateFromNext = True

      tData.Rows.Add(row)
    End Sub

    Public Overrides Function GetDefaultPreviewHTML(ByVal table As OblaTec.BW2Browser.Tools.Table) As String
      ' No preview for a missing or empty table.
      If table Is Nothing OrElse table.RowCount = 0 Then
        Return Nothing
      End If

      Dim tData As HtmlPreviewGenerator.DataSource
      If ShowHistory Then
        tData = CreateHistoryPreviewDateSource(table)
      Else
        tData = CreateDetailsPreviewDateSource(table)
      End If

      Dim html As String

      ' A new GUID gives each call its own folder under the application's Temp\Edit data path.
      Dim path As String = IO.Path.Combine(m_Portal.Application.DataPath, "Temp\\Edit\\" & System.Guid.NewGuid().ToString())
      Using generator As New HtmlPreviewGenerator(path)
        ' Recycled cases get a red header.
        If CBool(table.GetValue(0, "Case_RecycleBin")) Then
          generator.HeaderForeColor = Color.Red
        End If
        Dim result As HtmlPreviewGenerator.PreviewGenerationResult = generator.Generate(tData)
        ' Overwritten on every call, so GetEmbeddedPictures always reflects the latest preview.
        m_Images = result.Pictures
        html = result.Html

      End Using

      Return html
    End Function

    ''' <summary>
    ''' Rows appear in the order of these calls: title, five remarks (the first without caption and
    ''' with appendEmpty True), attachment links, properties, then relations.
    ''' </summary>
    Private Function CreateDetailsPreviewDateSource(table As Table) As HtmlPreviewGenerator.DataSource
      Dim tData As New HtmlPreviewGenerator.DataSource

      'Add title 
      AddTitle(tData, table)

      'Add 5 Remark fields
      AddRemark(tData, Nothing, CStr(table.GetValue("Case_Remarks")), True)
      AddRemark(tData, Me.GetCaptionByKey("Case_Solution"), CStr(table.GetValue("Case_Solution")), False)
      AddRemark(tData, Me.GetCaptionByKey("Case_RemarksReview"), CStr(table.GetValue("Case_RemarksReview")), False)
      AddRemark(tData, Me.GetCaptionByKey("Case_RemarksRelease"), CStr(table.GetValue("Case_RemarksRelease")), False)
      AddRemark(tData, Me.GetCaptionByKey("Case_RemarksResponsible"), CStr(table.GetValue("Case_RemarksResponsible")), False)

      'Add attachement links
      AddAttachmentLinks(tData)

      'Add properties
      AddProperty(tData, table, "Case_ReportedDate")
      AddProperty(tData, table, "Case_CloseDate")
      AddProperty(tData, table, "Case_ScheduledCloseDate")
      AddProperty(tData, table, "Case_Fixed_Release_Dimension_ID")
      AddProperty(tData, table, "Case_Account_ID")
      AddProperty(tData, table, "Case_AccountContact_ID")
      AddProperty(tData, table, "Case_InTheNameOf")
      AddProperty(tData, table, "Case_Personnel_ID")
      AddProperty(tData, table, "Case_Reported_Release_Dimension_ID")
      ' Both priority properties pass "2;" as the SuppressIf argument.
      AddProperty(tData, table, "Case_Reported_Priority_Dimension_ID", "2;")
      AddProperty(tData, table, "Case_Project_ID")
      AddProperty(tData, table, "Case_ProjectTask_ID")
      AddProperty(tData, table, "Case_Product_ID")
      AddProperty(tData, table, "Case_ProductVariant_ID")
      AddProperty(tData, table, "Case_ProductSerialNumber")
      AddProperty(tData, table, "Case_Status_Dimension_ID")
      AddProperty(tData, table, "Case_AssignedTo_Personnel_ID")
      AddProperty(tData, table, "Case_AssignedTo_Team_ID")
      AddProperty(tData, table, "Case_AssignedFrom_Personnel_ID")
      AddProperty(tData, table, "Case_Priority_Dimension_ID", "2;")
      AddProperty(tData, table, "Case_Flag_Dimension_ID")
      AddRelations(tData)

      Return tData
    End Function

    ''' <summary>
    ''' Builds title, two remarks, then one row per history entry; the subheader set by AddTitle is
    ''' replaced by the processing time at the end.
    ''' </summary>
    Private Function CreateHistoryPreviewDateSource(table As Table) As HtmlPreviewGenerator.DataSource
      Dim tData As New HtmlPreviewGenerator.DataSource

      'Add title 
      AddTitle(tData, table)

      'Add 2 Remark fields
      AddRemark(tData, Me.GetCaptionByKey("Case_Solution"), CStr(table.GetValue("Case_Solution")), False)
      AddRemark(tData, Me.GetCaptionByKey("Case_RemarksReview"), CStr(table.GetValue("Case_RemarksReview")), False)

      ' Both queries are sent in one batch; tables(0) and tables(1) follow this order.
      Dim queries As String() = {"", ""}

      Dim id As Long = CLng(table.GetValue("Case_ID"))

      Dim sb As New System.Text.StringBuilder()
      ' NextValue starts empty and is filled in afterwards by FillOutMutationPreviousValues.
      sb.AppendLine("SELECT Mutation_ID, Mutation_DateTime, Mutation_Type, Session_User_ID, MutationDetail_PropertyName, MutationDetail_Text AS PreviousValue, '' AS NextValue")
      sb.AppendLine("FROM tbw2Mutations")
      sb.AppendLine("JOIN tbw2Sessions ON Session_ID = Mutation_Session_ID")
      ' LEFT JOIN keeps creation records (Mutation_Type 0) that have no detail rows; other changes
      ' are kept only for assignee and status.
      sb.AppendLine("LEFT JOIN tbw2MutationDetails ON MutationDetail_Mutation_ID = Mutation_ID")
      sb.Append("WHERE Mutation_Item_ID = ").Append(id).AppendLine()
      sb.AppendLine("AND (Mutation_Type = 0 OR MutationDetail_PropertyName = 'Case_AssignedTo_Personnel_ID' OR MutationDetail_PropertyName = 'Case_Status_Dimension_ID')")
      sb.AppendLine("ORDER BY Mutation_DateTime ASC")
      queries(0) = sb.ToString()

      sb.Clear()
      sb.AppendLine("SELECT Activity_ID, Activity_AssignedTo_Personnel_ID, Activity_DateStart, Activity_Status_Dimension_ID, Activity_Subject, Activity_Remarks")
      sb.AppendLine("FROM terpActivities")
      sb.AppendLine("JOIN terpCases ON Case_ID = Activity_Item_ID AND Case_Account_ID = Activity_Account_ID")
      sb.Append("WHERE Activity_Item_ID = ").Append(id)
      sb.Append(" AND Activity_BOID = ").Append(Nortavex.Business.Constants.Activities.Objects.Email.Id).AppendLine()
      ' The bracketed template placeholder is expanded by ReplaceSQL below; the email query is the
      ' only one passed through it.
      sb.Append(" AND ([{SQLTemplate.Activities.WhereHidePrivate}])")
      sb.AppendLine("ORDER BY Activity_DateStart ASC")
      queries(1) = ReplaceSQL(sb.ToString(), False, Nothing, False)

      Dim tables As Table() = Portal.GetTablesNoCacheUpdate(queries)

      Dim mutations As Table = tables(0)
      Dim emails As Table = tables(1)
      ' The case's current value seeds the back-fill, so the newest matching change shows it as
      ' its new value.
      FillOutMutationPreviousValues(mutations, "Case_AssignedTo_Personnel_ID", CLng(table.GetValue("Case_AssignedTo_Personnel_ID")).ToString())
      FillOutMutationPreviousValues(mutations, "Case_Status_Dimension_ID", CLng(table.GetValue("Case_Status_Dimension_ID")).ToString())

      Dim history As New List(Of HistoryRow)

      For i As Integer = 0 To mutations.RowCount - 1
        AddMutationHistoryRow(mutations, history, i)
      Next
      For i As Integer = 0 To emails.RowCount - 1
        AddEmailHistoryRow(emails, history, i)
      Next
      ' OrderBy is stable, so equal timestamps keep changes before emails and an email's link row
      ' before its remark row.
      history = history.OrderBy(Function(x) x.EntryData).ToList()

      For i As Integer = 0 To history.Count - 1
        If i > 0 Then
          ' Example: entries at 09:00 and 11:30 give the second an elapsed time of 0.02:30; the
          ' first always gets zero.
          history(i).ElapsedTime = history(i).EntryData - history(i - 1).EntryData
        Else
          history(i).ElapsedTime = TimeSpan.Zero
        End If
        tData.Rows.Add(New HtmlPreviewGenerator.HtmlDataSourceRow(Nothing, CStr(history(i).ToHtml(Me.Portal)), Nothing))
      Next

      Dim processingTime As TimeSpan = TimeSpan.Zero
      If history.Any Then
        ' Closed cases measure from first to last entry; open cases measure from the first entry
        ' to now. Example: first entry two days ago, case open, gives 2.00:00 plus the hours
        ' since.
        If CLng(table.GetValue("Case_Status_Dimension_ID")) = Nortavex.Business.Constants.CustomerServices.Dimensions.SupportRequestStatusClosed.Id Then
          processingTime = history.Last().EntryData - history.First().EntryData
        Else
          processingTime = DateTime.Now - history.First().EntryData
        End If
      End If

      ' Format d\.hh\:mm renders one day, three hours and five minutes as "1.03:05".
      tData.SubHeader = GetCaptionByKey("ProcessingTime") & ": " & String.Format(" {0:d\.hh\:mm} day(s)", processingTime)

      Return tData
    End Function

    ''' <summary>
    ''' Adds two rows per email sharing date, user and colour: a link row and a remark row with a
    ''' tinted background. Inbox states are red, sent states yellow, all others grey.
    ''' </summary>
    Private Shared Sub AddEmailHistoryRow(emails As Table, history As List(Of HistoryRow), i As Integer)
      Dim entryDate As Date = CDate(emails.GetValue(i, "Activity_DateStart"))
      Dim userId As Long = CLng(emails.GetValue(i, "Activity_AssignedTo_Personnel_ID"))
      Dim statusId As Long = CLng(emails.GetValue(i, "Activity_Status_Dimension_ID"))
      Dim emailId As Long = CLng(emails.GetValue(i, "Activity_ID"))
      Dim subject As String = CStr(emails.GetValue(i, "Activity_Subject"))
      Dim color As String = "grey"
      Dim link As New BusinessItemLink(emailId, Nortavex.Business.Constants.Activities.Objects.Email.Id, subject)
      If statusId = Nortavex.Business.Constants.Activities.Dimensions.EmailStatusInbox.Id OrElse statusId = Nortavex.Business.Constants.Activities.Dimensions.EmailStatusInboxCompleted.Id Then
        color = "red"
      ElseIf statusId = Nortavex.Business.Constants.Activities.Dimensions.EmailStatusSent.Id OrElse statusId = Nortavex.Business.Constants.Activities.Dimensions.EmailStatusSentCompleted.Id Then
        color = "yellow"
      End If

      Dim linkText As String = "Email " & link.Html

      history.Add(New HistoryRow With {
                  .UserId = userId,
                  .Color = color,
                  .EntryData = entryDate,
                  .HtmlText = linkText})

      Dim remark As String = CStr(emails.GetValue(i, "Activity_Remarks"))
      remark = ProcessFormattedTextForHistoryPreview(remark)

      history.Add(New HistoryRow With {
                  .UserId = userId,
                  .Color = color,
                  .EntryData = entryDate,
                  .HtmlText = remark,
                  .AddTextBackground = True})
    End Sub

    ''' <summary>
    ''' A type 0 record reads as the Created caption; any other shows "Modified &lt;caption&gt;: old
    ''' -&gt; new", resolving ids through the cache and showing "[]" for 0.
    ''' </summary>
    Private Sub AddMutationHistoryRow(mutations As Table, history As List(Of HistoryRow), i As Integer)
      Dim entryDate As Date = CDate(mutations.GetValue(i, "Mutation_DateTime"))
      Dim mutationType As Integer = CInt(mutations.GetValue(i, "Mutation_Type"))
      Dim userId As Long = CLng(mutations.GetValue(i, "Session_User_ID"))
      Dim propertyName As String = CStr(mutations.GetValue(i, "MutationDetail_PropertyName"))
      Dim previousValue As Long
      ' TryParse leaves 0 on an empty or non-numeric value, which then shows as "[]".
      Long.TryParse(CStr(mutations.GetValue(i, "PreviousValue")), previousValue)
      Dim nextValue As Long
      Long.TryParse(CStr(mutations.GetValue(i, "NextValue")), nextValue)
      Dim mutationText As String

      If mutationType = 0 Then
        mutationText = GetCaptionByKey("Created")
      Else
        mutationText = String.Format("{0} {1}: {2} -> {3}", GetCaptionByKey("Modified"), GetCaptionByKey(propertyName),
          If(previousValue <> 0, Portal.Cache.GetItemTextMedium(previousValue), "[]"),
          If(nextValue <> 0, Portal.Cache.GetItemTextMedium(nextValue), "[]"))
      End If

      history.Add(New HistoryRow With {.UserId = userId,
          .Color = "grey",
          .EntryData = entryDate,
          .HtmlText = mutationText})
    End Sub

    ''' <summary>
    ''' Reduces RTF, HTML or BW2 HTML to plain text, keeps at most five non-blank lines, truncates
    ''' to 500 characters, HTML-encodes the result and turns CrLf breaks into br tags.
    ''' </summary>
    Private Shared Function ProcessFormattedTextForHistoryPreview(text As String) As String
      If Nortavex.Controls.FormattedTextConverter.IsRtf(text) Then
        text = Nortavex.Controls.FormattedTextConverter.ConvertRtfToPlainText(text, False)
      ElseIf Nortavex.Controls.FormattedTextConverter.IsHtml(text) Then
        text = Nortavex.Controls.FormattedTextConverter.ConvertHtmlToPlainText(text)
      ElseIf OblaTec.BW2Browser.Tools.FormattedTextConverter.IsBw2Html(text) Then
        text = OblaTec.BW2Browser.Tools.FormattedTextConverter.Html2Text(text)
      End If

      ' Nothing or empty text is returned as is, without encoding.
      If String.IsNullOrEmpty(text) Then
        Return text
      End If

      Dim sb As New System.Text.StringBuilder()

      Dim j As Integer = 0
      ' Splitting on both CR and LF with RemoveEmptyEntries keeps a CrLf pair from producing an
      ' empty entry.
      Dim parts As String() = text.Split(New Char() {ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
      For Each part As String In parts
        If Not String.IsNullOrWhiteSpace(part) Then
          If j > 0 Then
            sb.AppendLine()
          End If
          sb.Append(part)
          j += 1
          ' Stops after the fifth kept line.
          If (j >= 5) Then Exit For
        End If
      Next

      text = sb.ToString.TruncateTo(500, True)

      Return System.Web.HttpUtility.HtmlEncode(text).Replace(ControlChars.CrLf, "<br/>")
    End Function

    ''' <summary>
    ''' Walks changes of one property from newest to oldest, giving each the value that followed it.
    ''' Example: current value C with changes recorded as A-&gt;? (older) and B-&gt;? (newer): the
    ''' newer row gets C and value becomes B, then the older row gets B. Returns the value before
    ''' the oldest match. The name comparison ignores case.
    ''' </summary>
    Private Shared Function FillOutMutationPreviousValues(mutations As Table, propertyName As String, value As String) As String
      For i As Integer = mutations.RowCount - 1 To 0 Step -1
        If String.Compare(CStr(mutations.GetValue(i, "MutationDetail_PropertyName")), propertyName, True) = 0 Then
          mutations.SetValue(i, "NextValue", value)
          value = CStr(mutations.GetValue(i, "PreviousValue"))
        End If
      Next
      Return value
    End Function

    ''' <summary>
    ''' One history entry; ToHtml renders it as a self-contained single-row table document.
    ''' </summary>
    Private Class HistoryRow
      Property Color As String
      Property EntryData As Date
      Property UserId As Long
      Property ElapsedTime As TimeSpan

      Property HtmlText As String
      Property AddTextBackground As Boolean

      Function ToHtml(p As OblaTec.BW2Browser.Portal) As Object
        Dim sb As New System.Text.StringBuilder()

        sb.Append("<html><body><table width='100%'><tr>")
        ' Narrow colour strip; an empty colour falls back to white.
        sb.Append("<td style='width:10px; background-color:").Append(If(String.IsNullOrEmpty(Color), "white", Color)).Append("'>&nbsp</td>")
        sb.Append("<td style='width:10px;'>&nbsp</td>")
        sb.AppendFormat("<td style='width:120px;'>{0:d} {0:HH:mm}</td>", EntryData)
        Dim user As String = If(UserId <> 0, p.Cache.GetItemTextShort(UserId), "&nbsp;")
        ' The user's short text is truncated to 10 characters; user id 0 gives a blank cell.
        sb.Append("<td style='width:80px;'>").Append(user.TruncateTo(10, True)).Append("</td>")
        ' A zero elapsed time leaves the cell blank, which covers the first entry and entries
        ' sharing the previous timestamp.
        If ElapsedTime <> TimeSpan.Zero Then
          sb.AppendFormat("<td style='width:120px;'>{0:d\.hh\:mm} {1}</td>", ElapsedTime, p.Translation.GetFieldCurrentCaption("Day(s)", ""))
        Else
          sb.Append("<td style='width:120px;'>&nbsp;</td>")
        End If

        If AddTextBackground Then
          sb.Append("<td style='width:auto; background-color: #E1FFE1'>")
        Else
          sb.Append("<td style='width:auto;'>")
        End If
        ' HtmlText is inserted without encoding; email remarks arrive already encoded from
        ' ProcessFormattedTextForHistoryPreview.
        sb.Append(If(String.IsNullOrWhiteSpace(HtmlText), "&nbsp;", HtmlText))
        sb.Append("</td>")
        sb.Append("</tr></table></body></html>")
        Return sb.ToString()
      End Function

    End Class
  End Class

End Namespace
