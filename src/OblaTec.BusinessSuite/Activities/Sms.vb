' Drives an SMS activity form: recipients are edited as tags in the "To" tag-input control, and
' the semicolon-joined phone numbers are kept in the Activity_To property. Typing in that control
' starts an asynchronous lookup whose results come back through DataAvailable as suggestion tags.
' Choosing a suggestion can fill the account, contact or personnel link properties, and
' OnPropertyChanged then adds matching receivers and replaces the salutation mark in the text.
' While no form is visible, the same recipients live in the lazily created Recipients collection
' instead of the control. OnBeforeSave copies an edited control into that collection, and
' OnSaveInternal writes it to the database script; sending moves the item to the outbox icon and
' pending status.
Imports OblaTec.BW2Global
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.DataEntry
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Utils
Imports OblaTec.BW2Browser.BusinessObjects
Imports Nortavex.Business

Namespace Activities

    ''' <summary>
    ''' The icon dimension (draft, error, outbox, sent) decides what is editable, which toolbar
    ''' entries appear and whether the item can be sent. Most recipient logic branches on
    ''' Me.Visible: if true it works on the tag control, otherwise on the Recipients collection and
    ''' the Activity_To string.
    ''' </summary>
    Public Class Sms
        Inherits ActivityBase

        ''' <summary>
        ''' Re-entrancy guard. It is true while a TagAdding event is handled, so property changes
        ''' made during that handler skip AddReceiver, RemoveReceiver and the cell-number lookup in
        ''' OnPropertyChanged, and no duplicate tags are created.
        ''' </summary>
        Private m_tagAdding As Boolean = False
        ''' <summary>
        ''' Set in OnCreate and used by both ValidateSmsNumbers overloads and by DataAvailable, so
        ''' those must not run before OnCreate.
        ''' </summary>
        Private m_phoneNumberConverter As Interfaces.SMS.IPhoneNumberConverter
        ''' <summary>
        ''' Created on first access through Recipients. FillTagsFromRecipientString and
        ''' OnSaveInternal test this field directly so that a collection is not created only to be
        ''' cleared or saved empty.
        ''' </summary>
        Private m_Recipients As RecipientTagInputCollection = Nothing
        ''' <summary>
        ''' Placeholder text looked up in the SMS remarks by ReplaceSalutation; it is read from the
        ''' registry in OnCreate and falls back to an empty string when the entry is missing.
        ''' </summary>
        Private m_SalutationMark As String = ""

        ''' <summary>
        ''' Dispatcher for every tag-input event routed through OnControlEvent, chosen by the
        ''' runtime type of the event argument. Text changes start a lookup, browse requests open a
        ''' multi-select browse, popup menus get an "Open" entry, adding a tag may fill a link
        ''' property, async data becomes suggestions, collection changes rewrite Activity_To, and a
        ''' double click opens the item behind a tag.
        ''' </summary>
        Public Sub HandleTagInputControlEvent(ByVal sender As Forms.Control, ByVal e As ControlEventArg)
            If TypeOf e Is OblaTec.BW2Browser.Controls.TagInputControl.TextChanged Then
                Dim ev As OblaTec.BW2Browser.Controls.TagInputControl.TextChanged = DirectCast(e, OblaTec.BW2Browser.Controls.TagInputControl.TextChanged)
                ' The query runs asynchronously; its rows come back later as an AsyncDataAvailable
                ' event handled below.
                SearchPhoneNumberItem(ev)
            ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TagInputControl.BrowseForMore Then
                Dim ev As OblaTec.BW2Browser.Controls.TagInputControl.BrowseForMore = DirectCast(e, OblaTec.BW2Browser.Controls.TagInputControl.BrowseForMore)
                BrowseForMore(DirectCast(sender, OblaTec.BW2Browser.Controls.TagInputControl), ev.SupportedObjectGUID)
            ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TagInputControl.OnShowPopUpMenu Then
                Dim ev As OblaTec.BW2Browser.Controls.TagInputControl.OnShowPopUpMenu = DirectCast(e, OblaTec.BW2Browser.Controls.TagInputControl.OnShowPopUpMenu)
                ' The "Open" menu is created once per item and reused for every popup.
                If Not Me.Menus.KeyExists("Open") Then
                    Me.Menus.Add("Open", "OpenItem", "edit-item")
                End If
                ' The clicked tag is stored on the shared menu item so that the handler for "Open"
                ' knows which item to open.
                ev.MenuItem.Item("Open").CustomData("Tag") = ev.Tag
                ev.MenuBar.Add(ev.MenuItem.Item("Open"))
                ev.MenuBar.AddSeparator()
            ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TagInputControl.TagAdding Then
                Dim ev As OblaTec.BW2Browser.Controls.TagInputControl.TagAdding = DirectCast(e, OblaTec.BW2Browser.Controls.TagInputControl.TagAdding)
                ' A TagAdding raised while another one is still being handled, for example by tags
                ' added from BrowseForPhoneNumbers, is cancelled outright.
                If m_tagAdding Then
                    ev.Cancel = True
                    Return
                End If
                ' The guard is set inside Try so the Finally always clears it, including on the
                ' Exit Sub further down and on exceptions.
                Try
                    m_tagAdding = True
                    ' The "No match" placeholder from DataAvailable carries Active="false";
                    ' picking it cancels the add and asks the control to open its browse-for-more
                    ' instead.
                    If ev.Tag.CustomString("Active") = "false" Then
                        ev.Cancel = True
                        ev.BrowseForMore = True
                    End If
                    ' Browse-for-more entries created in DataAvailable carry the object GUID in
                    ' "BrowseForMore"; picking one opens a filtered browse instead of adding the
                    ' entry itself as a recipient.
                    If ev.Tag.CustomString("BrowseForMore") <> "" Then
                        ev.Cancel = True
                        BrowseForPhoneNumbers(DirectCast(sender, OblaTec.BW2Browser.Controls.TagInputControl), ev.Tag.CustomString("BrowseForMore"))
                    End If
                    ' ItemBOID is used as a Boolean here, so only tags that belong to a stored
                    ' item (non-zero BOID) go on to fill a link property; raw typed numbers do
                    ' not.
                    If ev.Cancel = False AndAlso ev.Tag.ItemBOID Then
                        Dim bgi As BW2Browser.Infos.BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(ev.Tag.ItemBOID)
                        Dim optionalProp As String
                        ' The order matters: the first link property whose browse group contains
                        ' the tag's business object and which is still empty receives the item ID,
                        ' and only that one is set.
                        For Each optionalProp In New String() {"Activity_AccountContact_ID", "Activity_Account_ID", "Activity_PersonnelContact_ID", "Activity_Personnel_ID"}
                            If bgi.IsInGroup(Me.Properties(optionalProp).BrowseGUID) AndAlso Me.Properties(optionalProp).IsEmpty Then
                                Me.Properties(optionalProp).Value = ev.Tag.ItemID
                                ' Exit Sub leaves at once after one property is filled; the
                                ' Finally still resets the guard. Setting the value raises
                                ' OnPropertyChanged while the guard is true.
                                Exit Sub
                            End If
                        Next
                    End If
                Finally
                    m_tagAdding = False
                End Try
            ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TagInputControl.AsyncDataAvailable Then
                Dim ev As OblaTec.BW2Browser.Controls.TagInputControl.AsyncDataAvailable = DirectCast(e, OblaTec.BW2Browser.Controls.TagInputControl.AsyncDataAvailable)
                Me.DataAvailable(ev.Event, ev.Table)
            ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TagInputControl.TagCollectionModified Then
                ' Only controls whose name ends with "To" feed Activity_To; tag changes in any
                ' other tag control are ignored here.
                If Not sender.Name.EndsWith("To") Then
                    Exit Sub
                End If
                ' ManagedValue receives the joined string, for example tags with numbers A, an
                ' empty one and B give "A;B".
                If Not Me.Properties("Activity_To").ReadOnly Then
                    Me.Properties("Activity_To").ManagedValue = Sms.EmailTagsToString(DirectCast(sender, OblaTec.BW2Browser.Controls.TagInputControl))
                End If
            ElseIf TypeOf e Is OblaTec.BW2Browser.Controls.TagInputControl.TagDoubleClicked Then
                Dim ev As OblaTec.BW2Browser.Controls.TagInputControl.TagDoubleClicked = DirectCast(e, OblaTec.BW2Browser.Controls.TagInputControl.TagDoubleClicked)
                ' A double-clicked tag opens its item read-only when the activity itself is
                ' read-only, otherwise for writing.
                If ev.Tag.CanOpen Then
                    If Me.ReadOnly Then
                        Me.OpenItem(ev.Tag.ItemID, ev.Tag.ItemBOID, BusinessItem.OpenStyle.OpenReadOnly).Show()
                    Else
                        Me.OpenItem(ev.Tag.ItemID, ev.Tag.ItemBOID, BusinessItem.OpenStyle.OpenForWrite).Show()
                    End If
                End If
                ev = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Joins the "Email" custom string of each tag with ";", skipping blank ones; this slot
        ''' holds the phone number for SMS tags. No tags or only blank values give "".
        ''' </summary>
        Public Shared Function EmailTagsToString(ByVal tic As OblaTec.BW2Browser.Controls.TagInputControl) As String
            Dim result As String = ""
            For Each ti As OblaTec.BW2Browser.Controls.TagInput In tic.Tags
                Dim email As String = ti.CustomString("Email")
                If Trim(email) <> "" Then
                    If result <> "" Then result &= ";"
                    result &= email
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Created on first read, so callers never get Nothing; the backing field stays Nothing
        ''' until someone reads this property.
        ''' </summary>
        Public ReadOnly Property Recipients() As RecipientTagInputCollection
            Get
                If m_Recipients Is Nothing Then
                    m_Recipients = New RecipientTagInputCollection
                End If
                Return m_Recipients
            End Get
        End Property

        ''' <summary>
        ''' Builds the lookup SQL for the typed text from the SMS address IntelliSense helper and
        ''' hands it to the control for an asynchronous query.
        ''' </summary>
        Private Sub SearchPhoneNumberItem(ByVal ev As OblaTec.BW2Browser.Controls.TagInputControl.TextChanged)
            Dim intelli As New SmsAddressesIntelliSense
            Dim sql As String = intelli.GetSelectionSql(ev.Text, Portal)
            ' When the helper returns no SQL, no query is started and no suggestions appear for
            ' this text.
            If sql Is Nothing Then Exit Sub
            ev.Control.AsyncGetTable(ev, sql)
        End Sub

        ''' <summary>
        ''' Opens an unfiltered multi-select browse for the given object GUID and adds one tag per
        ''' selected ID; cancelling or selecting nothing leaves the control as it is.
        ''' </summary>
        Public Sub BrowseForMore(ByVal control As OblaTec.BW2Browser.Controls.TagInputControl, ByVal guid As String)
            Dim ids() As Long = BrowseMultiSelect(guid, String.Empty, "")
            If ids IsNot Nothing AndAlso ids.Length > 0 Then
                control.AddTagsFromIDs(ids, "Long")
            End If
        End Sub

        ''' <summary>
        ''' Opens a browse limited to entries that have a mobile number, turns the selected IDs into
        ''' phone tags, and links the first selected ID to the matching activity property. It is
        ''' called from the TagAdding handler, so m_tagAdding is true throughout.
        ''' </summary>
        Public Sub BrowseForPhoneNumbers(ByVal control As OblaTec.BW2Browser.Controls.TagInputControl, ByVal guid As String)
            Dim filter As String = String.Empty
            ' The filter depends on the object GUID; any other GUID leaves it empty, so the browse
            ' then shows all rows.
            Select Case guid
                Case "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e" ' Personnel
                    ' NULLIF turns empty strings into NULL so that COALESCE falls through; a row
                    ' with Mobile1 = '' and Mobile2 set passes the filter on Mobile2.
                    filter = "COALESCE(NULLIF(Personnel_Mobile1,''), NULLIF(Personnel_Mobile2,'')) IS NOT NULL"
                Case "d21c2edb-6e2e-4e0a-a58a-9ef5ab80b4ab" ' AccountContact
                    filter = "COALESCE(NULLIF(AccountContact_Mobile1,''), NULLIF(AccountContact_Mobile2,'')) IS NOT NULL"
                Case "995837f1-b13f-4010-aef1-85d6b56b8797" ' Account
                    filter = "COALESCE(NULLIF(Account_Mobile1,''), NULLIF(Account_Mobile2,'')) IS NOT NULL"
                Case "7316f2e8-b2ae-41df-a657-053080a3f79d" ' PersonnelContact
                    filter = "COALESCE(NULLIF(PersonnelContact_Mobile1,''), NULLIF(PersonnelContact_Mobile2,'')) IS NOT NULL"
            End Select
            Dim ids() As Long = Me.BrowseMultiSelect(guid, filter, "")
            ' Nothing selected or the browse cancelled ends here without touching tags or
            ' properties.
            If ids Is Nothing OrElse ids.Length = 0 Then Exit Sub
            ' The same ID list is looked up in all four tables in one UNION, so the caller does
            ' not need to know which table the browse came from. Each row yields the item ID, its
            ' BOID and the first non-empty mobile number.
            Dim sql As String = "SELECT Account_ID AS Item_ID, Account_BOID AS Item_BOID, COALESCE(NULLIF(Account_Mobile1,''), NULLIF(Account_Mobile2,'')) AS PhoneNumber FROM terpAccounts WHERE Account_ID IN (" & TextConverter.Join(ids, ",") & ")" & _
                " UNION SELECT AccountContact_ID AS Item_ID, AccountContact_BOID AS Item_BOID, COALESCE(NULLIF(AccountContact_Mobile1,''), NULLIF(AccountContact_Mobile2,'')) AS PhoneNumber FROM terpAccountsContacts WHERE AccountContact_ID IN (" & TextConverter.Join(ids, ",") & ")" & _
                " UNION SELECT PersonnelContact_ID AS Item_ID, PersonnelContact_BOID AS Item_BOID, COALESCE(NULLIF(PersonnelContact_Mobile1,''), NULLIF(PersonnelContact_Mobile2,'')) AS PhoneNumber FROM terpPersonnelsContacts WHERE PersonnelContact_ID IN (" & TextConverter.Join(ids, ",") & ")" & _
                " UNION SELECT Personnel_ID AS Item_ID, Personnel_BOID AS Item_BOID, COALESCE(NULLIF(Personnel_Mobile1,''), NULLIF(Personnel_Mobile2,'')) AS PhoneNumber FROM terpPersonnels WHERE Personnel_ID IN (" & TextConverter.Join(ids, ",") & ")"
            Dim table As Tools.Table = Me.Portal.GetTableNoCacheUpdate(sql)
            ' Tags are added before the link property is set; because m_tagAdding is still true,
            ' the property change below does not add a second tag through AddReceiver.
            AddPhoneNumberTags(control, table, ids)
            ' Only ids(0) is stored, since each link property holds a single item even when
            ' several were selected.
            Select Case guid
                Case "bf18e7d7-ffc0-4899-bb91-76b7411fdb6e" ' Personnel
                    Me.Properties("Activity_Personnel_ID").Value = ids(0)
                Case "d21c2edb-6e2e-4e0a-a58a-9ef5ab80b4ab" ' AccountContact
                    Me.Properties("Activity_AccountContact_ID").Value = ids(0)
                Case "995837f1-b13f-4010-aef1-85d6b56b8797" ' Account
                    Me.Properties("Activity_Account_ID").Value = ids(0)
                Case "7316f2e8-b2ae-41df-a657-053080a3f79d" ' PersonnelContact
                    Me.Properties("Activity_PersonnelContact_ID").Value = ids(0)
            End Select
        End Sub

        ''' <summary>
        ''' Adds one tag per selected ID, using the row with the same Item_ID; IDs of zero, IDs
        ''' without a row and rows with an empty number are skipped. The control's modify
        ''' notifications are suspended so the whole batch raises one change on ResumeModify.
        ''' </summary>
        Private Sub AddPhoneNumberTags(ByVal control As OblaTec.BW2Browser.Controls.TagInputControl, ByVal t As Tools.Table, ByVal ids() As Long)
            Dim DisplayMode As String = "Medium"
            control.SuspendModify()
            For i As Integer = 0 To ids.GetUpperBound(0)
                ' A Long used as a condition, so only non-zero IDs are processed.
                If ids(i) Then
                    Dim rowIdx As Integer = t.GetRowIndex(ids(i), "Item_ID")
                    If rowIdx < 0 Then Continue For
                    Dim phoneNumber As String = CStr(t.GetValue(rowIdx, "PhoneNumber"))
                    If String.IsNullOrEmpty(phoneNumber) = False Then
                        Dim BOID As Long = CLng(t.GetValue(rowIdx, "Item_BOID"))
                        Dim ti As New OblaTec.BW2Browser.Controls.TagInput
                        Dim bgi As BW2Browser.Infos.BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(BOID)
                        ti.ItemID = ids(i)
                        ti.IconKey = bgi.PictureKey
                        ti.ItemBOID = BOID
                        ' The display text is the item's medium caption plus the number in
                        ' brackets, for example "caption (number)"; Trim removes the leading space
                        ' when the caption is empty.
                        ti.Text = (Me.Portal.Cache.GetItemText(ti.ItemID, DisplayMode) & " (" & phoneNumber & ")").Trim
                        ' The number goes into the "Email" slot because EmailTagsToString and the
                        ' duplicate checks read that key.
                        ti.CustomString("Email") = phoneNumber
                        control.AddTag(ti)
                    End If
                End If
            Next
            ' Passing True lets the control report the batch as one modification, which then
            ' reaches TagCollectionModified and rewrites Activity_To.
            control.ResumeModify(True)
        End Sub

        ''' <summary>
        ''' Turns the async lookup rows into suggestion tags for the event that started the query,
        ''' adds a raw-number entry and browse entries for the "To" control, or a "No match"
        ''' placeholder for other controls, then resolves the event so the control shows the list.
        ''' </summary>
        Public Sub DataAvailable(ByVal ev As OblaTec.BW2Browser.Controls.TagInputControl.TextChanged, ByVal t As Tools.Table)
            Dim emailIntelli As New EmailAddressesIntelliSense
            ' The rows are parsed by the email address IntelliSense class; each value yields one
            ' suggestion.
            emailIntelli.ParseSelectionResults(t, Me.Portal)
            If emailIntelli.Count > 0 Then
                ev.ResultsCount = emailIntelli.Count
                ' The browse-for-more option is hidden only when the parsed count is lower than
                ' the match count.
                If emailIntelli.Count < emailIntelli.MatchCount Then ev.ShowBrowseForMore = False
                For Each v As EmailAddressesIntelliSense.Value In emailIntelli
                    Dim ti As New OblaTec.BW2Browser.Controls.TagInput
                    ' A non-zero owner BOID means the match belongs to an item: the tag gets the
                    ' item's ID, BOID and icon. Otherwise the matched text itself becomes the
                    ' number.
                    If v.OwnerBoid Then
                        Dim bgi As BW2Browser.Infos.BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(v.OwnerBoid)
                        ti.ItemID = v.OwnerId
                        ti.IconKey = bgi.PictureKey
                        ti.ItemBOID = v.OwnerBoid
                        If String.IsNullOrEmpty(v.Email) = False Then ti.CustomString("Email") = v.Email
                    Else
                        ti.IconKey = "ClbSMSDraft"
                        ti.CustomString("Email") = v.Text
                    End If
                    ti.Text = v.Text
                    ev.Tags.Add(ti)
                Next
            End If
            ' For the "To" control the typed text is offered as a raw number, but only when the
            ' overload below finds every ";"-separated part in canonical form.
            If ev.Control.Name.EndsWith("To") Then
                If Trim(ev.Text) <> "" AndAlso ValidateSmsNumbers(ev.Text) Then
                    Dim ti As New OblaTec.BW2Browser.Controls.TagInput
                    ' The display text is produced by the converter while the "Email" slot keeps
                    ' the text as typed.
                    ti.Text = m_phoneNumberConverter.Convert(ev.Text, True)
                    ti.CustomString("Email") = ev.Text
                    ti.IconKey = "ClbSMSDraft"
                    If ev.Tags.Count > 0 Then ev.Tags.Add(OblaTec.BW2Browser.Controls.TagInput.Separator)
                    ev.Tags.Add(ti)
                End If
                ' With AutoSelect the event is resolved right here with the current suggestions,
                ' before any browse entries are appended.
                If ev.Tags.Count > 0 Then
                    If ev.AutoSelect Then
                        DirectCast(ev, ControlEventArg).Handled = True
                        ev.Resolve()
                        Exit Sub
                    Else
                        ' Without AutoSelect, a separator divides the suggestions from the browse
                        ' entries added next.
                        ev.Tags.Add(OblaTec.BW2Browser.Controls.TagInput.Separator)
                    End If
                End If
                ' AutoSelect is cleared so the control does not pick a browse entry on its own.
                ev.AutoSelect = False
                ' The same four GUIDs as in BrowseForPhoneNumbers. Each becomes a browse entry if
                ' the configuration knows it as a business object or as an object group; unknown
                ' GUIDs are skipped.
                For Each guid As String In New String() {"bf18e7d7-ffc0-4899-bb91-76b7411fdb6e", "d21c2edb-6e2e-4e0a-a58a-9ef5ab80b4ab", "995837f1-b13f-4010-aef1-85d6b56b8797", "7316f2e8-b2ae-41df-a657-053080a3f79d"}
                    If Me.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(guid) Then
                        Dim ti As New OblaTec.BW2Browser.Controls.TagInput
                        Dim bgi As BW2Browser.Infos.BusinessObjectInfo = Me.Portal.ConfigurationInfo.BusinessObjectInfos(guid)
                        ti.IconKey = bgi.PictureKey
                        ti.Text = bgi.CurrentCaption
                        ti.CustomString("BrowseForMore") = guid
                        ev.Tags.Add(ti)
                    ElseIf Me.Portal.ConfigurationInfo.BusinessObjectGroupInfos.Exists(guid) Then
                        Dim ti As New OblaTec.BW2Browser.Controls.TagInput
                        Dim bggi As BW2Browser.Infos.BusinessObjectGroupInfo = Me.Portal.ConfigurationInfo.BusinessObjectGroupInfos(guid)
                        ti.IconKey = bggi.PictureKey
                        ti.Text = bggi.CurrentCaption
                        ti.CustomString("BrowseForMore") = guid
                        ev.Tags.Add(ti)
                    End If
                Next
            Else
                ' Controls other than "To" get no raw-number or browse entries, and never
                ' auto-select.
                ev.AutoSelect = False
                ' With no suggestions a disabled "No match" tag is shown; TagAdding turns choosing
                ' it into a browse request.
                If ev.Tags.Count = 0 Then
                    Dim ti As New OblaTec.BW2Browser.Controls.TagInput
                    ti.IconKey = ""
                    ti.Text = GetCaptionByKey("No match")
                    ti.CustomString("Active") = "false"
                    ev.Tags.Add(ti)
                End If
            End If
            ev.Resolve()
        End Sub

        ''' <summary>
        ''' Returns the "TagInputControlTo" control of the host, or Nothing when the item has no
        ''' host, for example when it is processed without a form.
        ''' </summary>
        Private Function GetPhoneNumberTagInputControl() As OblaTec.BW2Browser.Controls.TagInputControl
            Dim tic As OblaTec.BW2Browser.Controls.TagInputControl = Nothing
            If Me.Host IsNot Nothing Then tic = DirectCast(Me.Host.Control("TagInputControlTo"), OblaTec.BW2Browser.Controls.TagInputControl)
            Return tic
        End Function

        ''' <summary>
        ''' Fills the "To" control after layout from the recipient rows stored for this item, then
        ''' appends recipients that were collected while the form was not yet shown. Any exception
        ''' is discarded, so the form still opens.
        ''' </summary>
        Protected Overridable Sub HandleTagInputOnLayoutComplete()
            Dim emailTagInputControl As OblaTec.BW2Browser.Controls.TagInputControl = Nothing
            Try
                emailTagInputControl = GetPhoneNumberTagInputControl()
                If emailTagInputControl IsNot Nothing Then
                    ' A LEFT JOIN keeps recipients without a related item; those rows have no
                    ' Item_ID and become raw-number tags below.
                    Dim table As Tools.Table = Me.Portal.GetTableNoCacheUpdate("SELECT Item_ID, Item_BOID, EmailRecipient_Email, EmailRecipient_Type FROM terpEmailsRecipients " & _
                     "LEFT JOIN tbw2Items ON Item_ID=EmailRecipient_Related_Item_ID WHERE EmailRecipient_Item_ID=" & CType(Me.ID, String))
                    ' Adds a "Caption" column with the medium text of each Item_ID/Item_BOID pair;
                    ' this is read for item-backed rows.
                    table.FullTranslate(Me.Portal, "Item_ID", "Item_BOID", "Caption", "Medium")
                    emailTagInputControl.SuspendModify()
                    For ix As Integer = 0 To table.RowCount - 1
                        Dim ti As New OblaTec.BW2Browser.Controls.TagInput
                        ' Columns are read by position: 0 Item_ID, 1 Item_BOID, 2 the stored
                        ' number.
                        Dim email As String = CStr(table.GetValue(ix, 2))
                        ti.ItemID = CLng(table.GetValue(ix, 0))
                        ' A non-zero ItemID gives a caption-plus-number tag with the object's
                        ' icon; zero gives a plain draft-icon tag showing only the number.
                        If ti.ItemID Then
                            ti.ItemBOID = CLng(table.GetValue(ix, 1))
                            ti.Text = Trim(CStr(table.GetValue(ix, "Caption")) & " (" & email & ")")
                            ti.IconKey = Me.Portal.ConfigurationInfo.BusinessObjectInfos(ti.ItemBOID).PictureKey
                        Else
                            ti.Text = email
                            ti.IconKey = "ClbSMSDraft"
                        End If
                        ti.CustomString("Email") = email
                        emailTagInputControl.AddTag(ti)
                    Next
                    ' Tags loaded from the database are marked unmodified so that OnBeforeSave
                    ' does not treat them as an edit.
                    emailTagInputControl.Modified = False
                    ' Recipients gathered earlier, for example by FillTagsFromRecipientString or
                    ' AddReceiver while invisible, are moved into the control and the collection
                    ' is emptied.
                    If Me.Recipients.Count > 0 Then
                        For Each ti As OblaTec.BW2Browser.Controls.TagInput In Me.Recipients.TagInputs
                            emailTagInputControl.AddTag(ti)
                        Next
                        Me.Recipients.Clear()
                        ' Marked modified so OnBeforeSave copies the combined tag list back into
                        ' Recipients and it gets saved.
                        emailTagInputControl.Modified = True
                    End If
                    emailTagInputControl.ResumeModify(True)
                End If
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Builds a recipient tag for a stored item: the BOID and icon come from the item's
        ''' business object info and the text is "medium caption (number)". Modified is set so the
        ''' tag counts as a new recipient.
        ''' </summary>
        Public Function CreateEmailTagInputFromID(ByVal id As Long, ByVal email As String) As OblaTec.BW2Browser.Controls.TagInput
            Dim ti As New OblaTec.BW2Browser.Controls.TagInput
            Dim bgi As BW2Browser.Infos.BusinessObjectInfo = Me.Portal.GetItemBusinessObjectInfo(id)
            ti.ItemID = id
            ti.ItemBOID = bgi.ID
            ti.CustomData("Email") = email
            ti.IconKey = bgi.PictureKey
            ti.Text = (Me.Portal.Cache.GetItemTextMedium(id) & " (" & email & ")").Trim
            ti.Modified = True
            Return ti
        End Function

        ''' <summary>
        ''' Rebuilds Recipients from a ";"-separated number string, resolving each number to a
        ''' stored item where a phone entry matches. Used when the form is not visible and when
        ''' copying an SMS.
        ''' </summary>
        Public Sub FillTagsFromRecipientString(ByVal str As String)
            ' Clears when there is input, or when a collection already exists; an empty string
            ' with no collection creates nothing.
            If String.IsNullOrEmpty(str) = False OrElse Me.m_Recipients IsNot Nothing Then Me.Recipients.Clear()
            If String.IsNullOrEmpty(str) Then Exit Sub
            ' Empty parts are dropped, so "A;;B" yields two numbers and ";" yields none.
            Dim phoneNumbers() As String = str.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            If phoneNumbers.Length = 0 Then Exit Sub

            Dim sql As New System.Text.StringBuilder
            ' Each number becomes one row of a CTE holding the number as given and its searchable
            ' form; "A;B" produces two SELECT rows joined by UNION.
            sql.AppendLine("WITH tPhoneNumbers AS (")
            For i As Integer = 0 To phoneNumbers.Length - 1
                If i > 0 Then sql.AppendLine("UNION")
                sql.Append("SELECT ").Append(BW2GlobalModule.CDBStr(phoneNumbers(i)))
                ' Matching runs on the searchable form, so numbers written in different styles can
                ' match the same stored phone entry.
                sql.Append(" AS PhoneNumber, ").Append(BW2GlobalModule.CDBStr(BW2Browser.TextConverter.PhoneNumberToSearchableString(phoneNumbers(i))))
                sql.AppendLine(" AS SearchString")
            Next
            sql.AppendLine(")")
            sql.AppendLine("SELECT Item_ID, Item_BOID, PhoneNumber FROM tbw2PhoneNumbers")
            sql.AppendLine("JOIN tbw2Items ON Item_ID = PhoneNumber_Item_ID")
            ' Only numbers with a stored match return rows; the PhoneNumber column carries the
            ' number as it was given, which is what the lookup below searches.
            sql.AppendLine("JOIN tPhoneNumbers ON SearchString = PhoneNumber_SearchString")
            Dim table As Tools.Table = Me.Portal.GetTableNoCacheUpdate(sql.ToString())
            For j As Integer = 0 To phoneNumbers.GetUpperBound(0)
                If String.IsNullOrEmpty(phoneNumbers(j)) Then Continue For
                ' A negative index means no match, and the number becomes a plain draft tag. When
                ' several items share a number, the row GetRowIndex returns is used.
                Dim i As Integer = table.GetRowIndex(phoneNumbers(j), "PhoneNumber")
                Dim ti As New OblaTec.BW2Browser.Controls.TagInput
                If i >= 0 Then
                    ti.ItemID = CLng(table.GetValue(i, 0))
                    ti.ItemBOID = CLng(table.GetValue(i, 1))
                    ti.IconKey = Me.Portal.ConfigurationInfo.BusinessObjectInfos(ti.ItemBOID).PictureKey
                    ti.Text = Trim(Me.Portal.Cache.GetItemTextMedium(ti.ItemID) & " (" & phoneNumbers(j) & ")")
                Else
                    ti.IconKey = "ClbSMSDraft"
                    ti.Text = phoneNumbers(j)
                End If
                ti.CustomString("Email") = phoneNumbers(j)
                ' These tags are loaded, not edited, so they are marked unmodified.
                ti.Modified = False
                Me.Recipients.Add(ti)
            Next
        End Sub

        ''' <summary>
        ''' The base layout runs first, then the "To" control is filled. A saved item whose
        ''' Activity_To is read-only gets a disabled control.
        ''' </summary>
        Protected Overrides Sub OnLayoutComplete()
            MyBase.OnLayoutComplete()
            HandleTagInputOnLayoutComplete()
            ' Me.ID acts as a Boolean, so this only applies to saved items (non-zero ID).
            If Me.ID AndAlso Me.Properties("Activity_To").ReadOnly Then
                Dim numberTic As OblaTec.BW2Browser.Controls.TagInputControl = Me.GetPhoneNumberTagInputControl
                If numberTic IsNot Nothing Then numberTic.Enabled = False
            End If
        End Sub

        ''' <summary>
        ''' Checks and normalises the numbers in a property: entries are trimmed, one pair of
        ''' surrounding single quotes is removed, empty entries are dropped, and unless the property
        ''' is read-only it is rewritten joined by "; ". With silent set it throws instead of
        ''' writing a history entry; it returns False when any entry is not in canonical form.
        ''' </summary>
        Private Function ValidateSmsNumbers(ByVal sender As BusinessProperty, Optional ByVal silent As Boolean = False) As Boolean
            Dim SmsNumberList As String = CStr(sender.Value)
            ' An empty or Nothing value counts as valid and is left unchanged.
            If SmsNumberList Is Nothing OrElse SmsNumberList = String.Empty Then Return True

            ' For example " A ; ; 'B' " splits into three parts; after the loop the array starts
            ' with "A","B" and strPos is 2.
            Dim strLst() As String = Split(SmsNumberList, ";")
            Dim strPos As Integer = 0
            Dim nonConformingNumber As Boolean = False
            Dim errMsg As String = ""
            For i As Integer = 0 To strLst.GetUpperBound(0)
                ' The array is compacted in place: strPos trails i and only advances past
                ' non-empty entries, so the kept entries end up at the front.
                strLst(strPos) = Trim(strLst(i))
                ' Only a value both starting and ending with a quote is unwrapped, then trimmed
                ' again; "'B'" becomes "B", while "'B" is kept as it is.
                If strLst(strPos).StartsWith("'") AndAlso strLst(strPos).EndsWith("'") Then strLst(strPos) = Trim(strLst(strPos).Substring(1, strLst(strPos).Length - 2))
                If strLst(strPos) <> "" Then
                    ' Only the first non-canonical entry builds the message; later ones still
                    ' count as kept entries but add nothing more.
                    If nonConformingNumber = False AndAlso Not m_phoneNumberConverter.IsInCanonicalForm(strLst(strPos)) Then
                        Dim propertyCaption As String = GetCaptionByKey(sender.Name)
                        errMsg = GetCaptionByKey("CallNumerNotSpecified") & " (" & propertyCaption & "): " & strLst(i)
                        If Not silent AndAlso Visible Then
                            ' The history entry is shown only when not silent and the item is
                            ' visible; the same key is removed again below once all numbers pass.
                            Host.AddHistoryEntry("CallNumerNotSpecified", errMsg, "msgbox1")
                        End If
                        nonConformingNumber = True
                    End If
                    strPos = strPos + 1
                End If
            Next

            ' Read-only properties keep their text; otherwise the kept entries are joined with ";
            ' ", so the example gives "A; B".
            If Not sender.ReadOnly Then
                ReDim Preserve strLst(strPos - 1)
                sender.ManagedValue = Join(strLst, "; ")
            End If
            If nonConformingNumber = False AndAlso Visible AndAlso Not silent Then
                Host.RemoveHistoryEntry("CallNumerNotSpecified")
            End If
            ' ArgumentException takes the message first and the parameter name second, so
            ' ParamName carries the full error text; IsSendable and SendSms read it from there.
            If silent AndAlso nonConformingNumber Then Throw New ArgumentException("CallNumerNotSpecified", errMsg)

            Return Not nonConformingNumber
        End Function

        ''' <summary>
        ''' The phone converter and salutation mark are set before MyBase.OnCreate so that
        ''' validation and salutation code running during base creation can use them. New items get
        ''' the status GUID; saved items get fields locked by icon.
        ''' </summary>
        Protected Overrides Sub OnCreate()
            m_phoneNumberConverter = Interfaces.SMS.PhoneNumberConverterFactory.Create()
            m_SalutationMark = Me.Portal.RegistryEntry("5d641507-bdd4-4088-b741-fd2571b151d2")
            If m_SalutationMark Is Nothing Then m_SalutationMark = ""
            ' Runtime_DateSent is added as a runtime date property.
            Me.Properties.Add("Runtime_DateSent", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, True)

            ' A zero ID means a new, not yet saved SMS.
            If ID = 0 Then
                MyBase.OnCreate()
                Me.Properties("Activity_Status_Dimension_ID").Value = "6bb33b56-32f7-423a-a16c-6fe3dd19bcc2"
            Else
                MyBase.OnCreate()
                ' In interactive sessions the start date of a saved SMS cannot be changed.
                If Application.Interactive Then
                    Me.Properties("Activity_DateStart").ReadOnly = True
                End If
                ' An outbox SMS becomes fully read-only, but only in interactive sessions. Any
                ' other icon locks sender, recipients, sent date and text.
                Select Case Me.Properties.Item("Activity_Icon_Dimension_ID").ValueAsInt64
                    Case Constants.Activities.Dimensions.SmsIconOutbox.ID
                        If Application.Interactive Then Me.ReadOnly = True
                    Case Else
                        Me.Properties("Activity_From").ReadOnly = True
                        Me.Properties("Activity_To").ReadOnly = True
                        Me.Properties("Runtime_DateSent").ReadOnly = True
                        Me.Properties("Activity_Remarks").ReadOnly = True
                End Select
                ' A sent SMS gets the SendNewSms menu; OnFillToolBar later puts it first in the
                ' toolbar.
                If Me.Properties.Item("Activity_Icon_Dimension_ID").ValueAsInt64 = Constants.Activities.Dimensions.SmsIconSent.ID Then
                    Me.Menus.Add("SendNewSms", "SendNewSms", "ClbSMSSend", "SendNewSms").Enabled = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' New SMS items default to the private security dimension, with Nothing passed as the
        ''' first argument.
        ''' </summary>
        Protected Overrides Sub SetDefaultSecurity()
            SetDefaultSecurity(Nothing, Constants.Common.Dimensions.SecurityPrivate.Id)
        End Sub

        ''' <summary>
        ''' Reacts after the base handler: Activity_To is revalidated or turned into Recipients,
        ''' link property changes add receivers and replace the salutation while the SMS is a draft
        ''' or error, and the private dimension toggles which fields are required. Every change ends
        ''' by refreshing the send menu's enabled state.
        ''' </summary>
        Protected Overrides Sub OnPropertyChanged(ByVal sender As BusinessProperty, ByVal OldValue As Object)
            MyBase.OnPropertyChanged(sender, OldValue)

            Select Case sender.Name
                Case "Activity_To"
                    ' Validation only runs for a visible draft or error SMS, so the property is
                    ' normalised and history messages appear only there.
                    If Me.Visible AndAlso Me.IsEditable AndAlso ValidateSmsNumbers(sender) Then
                        ValidateSmsNumbers(Me.Properties("Activity_To"))
                    End If
                    ' For a new SMS handled without a form, the tag collection is rebuilt from the
                    ' string so OnSaveInternal saves matching recipient rows.
                    If ID = 0 AndAlso Not Me.Visible Then
                        Select Case sender.Name
                            Case "Activity_To"
                                Me.FillTagsFromRecipientString(CStr(sender.Value))
                        End Select
                    End If
                ' SuppressSubRequests disables all of this, and only draft or error SMS items are
                ' affected.
                Case "Activity_Account_ID", "Activity_AccountContact_ID", "Activity_PersonnelContact_ID", "Activity_Personnel_ID"
                    If Not Me.SuppressSubRequests Then
                        Select Case CType(Me.Properties.Item("Activity_Icon_Dimension_ID").Value, Long)
                            Case Constants.Activities.Dimensions.SmsIconDraft.ID, Constants.Activities.Dimensions.SmsIconError.ID
                                ' With no recipients yet, the changed link fills the recipients.
                                ' With existing recipients, the branch further down adds to them
                                ' instead.
                                If CStr(Me.Properties("Activity_To").Value) = "" Then
                                    Dim x As String = ""
                                    ' HasAccountInfo fills the phone number for individual
                                    ' accounts and returns True only when the account also has a
                                    ' salutation.
                                    If sender.Name = "Activity_Account_ID" Then
                                        If Me.HasAccountInfo(x) Then
                                            Me.ReplaceSalutation(CLng(Me.Properties("Activity_Account_ID").Value))
                                        End If
                                        ' With a form the account's cell number is added as a tag;
                                        ' without one the number from HasAccountInfo becomes the
                                        ' whole Activity_To value.
                                        If Not m_tagAdding Then
                                            If Me.Visible Then
                                                Me.AddReceiver("Activity_Account_ID", False)
                                            Else
                                                Me.Properties("Activity_To").Value = x
                                            End If
                                        End If
                                    Else
                                        ' Account contact wins over personnel contact, which wins
                                        ' over personnel; the first non-zero ID is used, whichever
                                        ' property changed.
                                        Dim ID As Long = CType(Me.Properties("Activity_AccountContact_ID").Value, Long)
                                        If ID = 0 Then ID = CType(Me.Properties("Activity_PersonnelContact_ID").Value, Long)
                                        If ID = 0 Then ID = CType(Me.Properties("Activity_Personnel_ID").Value, Long)
                                        If ID <> 0 Then
                                            If m_tagAdding = False Then
                                                Try
                                                    x = Me.GetReceiverCellNumber(ID)
                                                    Dim numberTic As OblaTec.BW2Browser.Controls.TagInputControl = Me.GetPhoneNumberTagInputControl
                                                    ' When no "To" control exists, the number is
                                                    ' assigned to Activity_To directly. Any failure
                                                    ' during lookup or tag creation is discarded.
                                                    If numberTic IsNot Nothing Then numberTic.AddTag(Me.CreateEmailTagInputFromID(ID, x)) Else Me.Properties("Activity_To").Value = x
                                                Catch
                                                End Try
                                            End If
                                            Me.ReplaceSalutation(ID)
                                        End If
                                    End If
                                Else
                                    ' Recipients already exist: the changed link's receiver is
                                    ' added next to them.
                                    Dim x As String
                                    If sender.Name = "Activity_Account_ID" Then
                                        x = ""
                                        If Me.HasAccountInfo(x) Then
                                            Me.AddReceiver("Activity_Account_ID", False)
                                            Me.ReplaceSalutation(CLng(sender.Value))
                                        End If
                                    Else
                                        ' For these branches the local only holds the property
                                        ' name; no phone number is read here.
                                        x = sender.Name
                                        If x = "Activity_AccountContact_ID" Then
                                            ' An account contact replaces the account's receiver:
                                            ' the account's number is removed before the contact's
                                            ' is added.
                                            Me.RemoveReceiver("Activity_Account_ID")
                                            Me.AddReceiver("Activity_AccountContact_ID", False)
                                        ElseIf x = "Activity_PersonnelContact_ID" Then
                                            Me.AddReceiver("Activity_PersonnelContact_ID", False)
                                        ElseIf x = "Activity_Personnel_ID" Then
                                            Me.AddReceiver("Activity_Personnel_ID", False)
                                        End If
                                        Me.ReplaceSalutation(CLng(sender.Value))
                                    End If
                                End If
                        End Select
                    End If
                Case "Activity_Private_Dimension_ID"
                    ' The GUIDs are resolved to item IDs and compared with the new value. One
                    ' value makes the project required when it is empty and the team optional; the
                    ' other value does the reverse.
                    If CLng(sender.Value) = Me.Portal.GetItemIDbyGUID("faaac25d-3c33-4979-96c5-6f501a0b9697") Then
                        If Me.Properties.Item("Activity_Project_ID").IsEmpty Then
                            Me.Properties.Item("Activity_Project_ID").RequiresValue = True
                        End If
                        Me.Properties.Item("Activity_AssignedTo_Team_ID").RequiresValue = False
                    ElseIf CLng(sender.Value) = Me.Portal.GetItemIDbyGUID("b3cf8c07-e489-4360-9b06-ee46f3b1c7f0") Then
                        ' The team becomes required only while it is still empty; an already
                        ' filled team is not marked.
                        If Me.Properties.Item("Activity_AssignedTo_Team_ID").IsEmpty Then Me.Properties.Item("Activity_AssignedTo_Team_ID").RequiresValue = True
                        Me.Properties.Item("Activity_Project_ID").RequiresValue = False
                    Else
                        ' Any other private dimension value makes neither field required.
                        Me.Properties.Item("Activity_Project_ID").RequiresValue = False
                        Me.Properties.Item("Activity_AssignedTo_Team_ID").RequiresValue = False
                    End If
            End Select

            ' The send menu may be absent; when present it follows IsSendable after every property
            ' change.
            Dim mnuItem As Tools.MenuItem = Me.Menus.FindMenuItem("sendemailnow")
            If mnuItem IsNot Nothing Then mnuItem.Enabled = Me.IsSendable
        End Sub

        ''' <summary>
        ''' Runs after the base validation and can only add a cancel: clearing the assignee of a
        ''' visible draft or error SMS is refused unless the private dimension is one of three
        ''' listed values. Remarks longer than the registry maximum are refused too.
        ''' </summary>
        Protected Overrides Sub OnPropertyValidate(ByVal sender As BusinessProperty, ByRef NewValue As Object, ByRef cancel As Boolean)
            MyBase.OnPropertyValidate(sender, NewValue, cancel)

            If sender.Name = "Activity_AssignedTo_Personnel_ID" Then
                ' Only a new value of 0, meaning the assignee is being cleared, is checked.
                If Me.SuppressSubRequests = False AndAlso CLng(NewValue) = 0 Then
                    Dim isSmsOutboxOrError As Boolean = False
                    ' Forms that are not visible skip the check and accept the cleared value.
                    If Me.Visible Then
                        Dim iconGuid As String = Portal.GetItemGUIDbyID(CLng(Me.Properties("Activity_Icon_Dimension_ID").Value))
                        Select Case CType(Me.Properties.Item("Activity_Icon_Dimension_ID").Value, Long)
                            Case Constants.Activities.Dimensions.SmsIconDraft.ID, Constants.Activities.Dimensions.SmsIconError.ID
                                isSmsOutboxOrError = True
                        End Select
                    End If
                    If isSmsOutboxOrError Then
                        ' The three listed GUIDs accept the empty assignee; any other private
                        ' dimension falls to Case Else.
                        Select Case Me.Portal.GetItemGUIDbyID(CLng(Me.Properties("Activity_Private_Dimension_ID").Value))
                            Case "0c3e563e-b6ff-4798-9bd3-b8dd5dbd4a35", "6492f59f-df66-4803-a729-0fee7670f5ad", "faaac25d-3c33-4979-96c5-6f501a0b9697"
                            Case Else
                                Try
                                    ' The balloon is shown on the property's control if it can be
                                    ' found; a failure to show it does not stop the cancel below.
                                    sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_" & sender.Name), , "msgbox2")
                                Catch
                                End Try
                                cancel = True
                        End Select
                    End If
                End If
            End If

            If sender.Name = "Activity_Remarks" Then
                ' The limit comes from a registry entry; for example with a limit of 160, a text
                ' of 161 characters is rejected and one of 160 is accepted.
                Dim maxLength As Decimal = Portal.RegistryEntryDecimal("afdf4f15-e76a-4cb5-97f0-2a656105a7cb")
                Dim actualLength As Decimal = CType(NewValue, String).Length

                ' Empty text is always accepted, whatever the limit.
                If CType(NewValue, String) <> String.Empty AndAlso actualLength > maxLength Then
                    Try
                        sender.FindControl().BalloonBox(GetCaptionByKey("ValidationRule_Activity_AssignedTo_SmsRemark"), , "msgbox2")
                    Catch
                    End Try
                    cancel = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' Tag-input events are handled here before the base class sees them.
        ''' </summary>
        Protected Overrides Sub OnControlEvent(ByVal sender As Forms.Control, ByVal e As ControlEventArg)
            Me.HandleTagInputControlEvent(sender, e)
            MyBase.OnControlEvent(sender, e)
        End Sub

        ''' <summary>
        ''' After layout the window caption gets the recipient string appended and focus goes to the
        ''' text control. A saved editable SMS is revalidated so any number message shows at once.
        ''' </summary>
        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            Dim s As String = CStr(Me.Properties("Activity_To").Value)
            If s <> "" Then Me.Host.CurrentCaption = Me.BusinessObject.CurrentCaption & ": " & s
            Me.Host.Control("SmsTextControl").SetFocus()
            ' Me.ID as a Boolean: only saved items (non-zero ID) are validated here.
            If Me.ID AndAlso Me.IsEditable Then Me.ValidateSmsNumbers(Me.Properties("Activity_To"))
        End Sub

        ''' <summary>
        ''' SendNewSms opens a new copy, and then the current SMS window is closed.
        ''' </summary>
        Protected Overrides Sub OnMenuItemClick(ByVal Key As String, ByVal button As MouseButtons)
            MyBase.OnMenuItemClick(Key, button)
            Select Case Key
                Case "SendNewSms"
                    Me.SendNewSms()
                    Me.Close()
            End Select
        End Sub

        ''' <summary>
        ''' Draft and error SMS items swap SaveAndClose for the send command placed first; a sent
        ''' SMS gets SendNewSms first instead.
        ''' </summary>
        Protected Overrides Sub OnFillToolBar()
            MyBase.OnFillToolBar()
            Select Case CType(Me.Properties.Item("Activity_Icon_Dimension_ID").Value, Long)
                Case Constants.Activities.Dimensions.SmsIconDraft.ID, Constants.Activities.Dimensions.SmsIconError.ID
                    Me.Host.ToolBar.Item("SaveAndClose").Remove()
                    Dim mnuSendEmailNow As Tools.MenuItem = Me.Menus.FindMenuItem("sendemailnow")
                    If mnuSendEmailNow IsNot Nothing Then
                        Me.Host.ToolBar.AddAtPosition(mnuSendEmailNow, 0)
                        ' Enabled state follows IsSendable, which also sets the tooltip key.
                        mnuSendEmailNow.Enabled = Me.IsSendable
                    End If
                Case Constants.Activities.Dimensions.SmsIconSent.ID
                    ' The SendNewSms menu exists here because OnCreate adds it for the same sent
                    ' icon.
                    Me.Host.ToolBar.AddAtPosition(Me.Menus("SendNewSms"), 0)
            End Select
        End Sub

        Protected Overrides Sub OnCheckForSave(ByRef DontSave As Boolean, ByRef Cancel As Boolean)
            ' Remarks are requested first so that the base check sees the current text value.
            Me.OnPropertyNeedsData("Activity_Remarks")
            MyBase.OnCheckForSave(DontSave, Cancel)
        End Sub

        ''' <summary>
        ''' After base checks, the subject is filled from the text, and any modified "To" control's
        ''' tags replace Recipients for saving.
        ''' </summary>
        Protected Overrides Sub OnBeforeSave(ByRef Cancel As Boolean)
            Me.OnPropertyNeedsData("Activity_Remarks")
            MyBase.OnBeforeSave(Cancel)

            ' The subject is only written when the base class did not cancel.
            If Cancel = False Then
                Dim remarks As String = CStr(Me.Properties.Item("Activity_Remarks").Value)
                ' The first 50 characters are taken before line breaks are replaced, so each CR LF
                ' counts as two; "Hi" CR LF "there" becomes "Hi there".
                If Not String.IsNullOrEmpty(remarks) Then remarks = Left(remarks, 50).Replace(Chr(13) & Chr(10), " ")
                Me.Properties.Item("Activity_Subject").Value = remarks
            End If

            If Me.Host IsNot Nothing Then
                For Each ctrl As Forms.Control In Me.Host.GetControls()
                    ' Only controls whose name ends with "To" and that changed since load count;
                    ' clearing Modified keeps the next save from copying the same tags again.
                    If TypeOf ctrl Is OblaTec.BW2Browser.Controls.TagInputControl AndAlso ctrl.Modified AndAlso ctrl.Name.EndsWith("To") Then
                        Me.Recipients.Clear()
                        Me.Recipients.AddRange(DirectCast(ctrl, OblaTec.BW2Browser.Controls.TagInputControl).Tags)
                        ctrl.Modified = False
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' After the base save, an SMS whose icon just changed to outbox gets its pending-send time
        ''' stamped, and the recipient collection is saved as SMS recipients if it was ever created.
        ''' </summary>
        Protected Overrides Sub OnSaveInternal(ByVal dbs As DBScript, ByVal propertyResolver As Hashtable)
            MyBase.OnSaveInternal(dbs, propertyResolver)

            ' Only a change to outbox counts; saving an outbox SMS again without a change leaves
            ' the time alone.
            If Me.Properties.Item("Activity_Icon_Dimension_ID").HasChanged AndAlso CType(Me.Properties.Item("Activity_Icon_Dimension_ID").Value, Long) = Constants.Activities.Dimensions.SmsIconOutbox.ID Then
                Dim resID As String = CStr(Me.ID)
                ' An unsaved item has no ID yet, so a resolver string lets the script use the ID
                ' created earlier in the same script.
                If Me.ID = 0 Then resID = BusinessObjects.ResolveID.GetResolverString(dbs, Me.GUID)
                dbs.AddSQL("UPDATE terpActivities SET Activity_DatePendingSend=getdate() WHERE Activity_ID=" & resID)
            End If

            ' Tests the field, not the property, so an item whose recipients were never touched
            ' writes no recipient rows.
            If Me.m_Recipients IsNot Nothing Then Me.Recipients.SaveToDBScript(Me, dbs, RecipientType.Sms)
        End Sub

        ''' <summary>
        ''' Active means the status is one of four GUIDs; the first is the one OnCreate gives new
        ''' items and the third is the one SendSms sets.
        ''' </summary>
        Public Overrides Function IsStatusActive() As Boolean
            Select Case Me.Portal.GetItemGUIDbyID(CType(Me.Properties("Activity_Status_Dimension_ID").Value, Long))
                Case "6bb33b56-32f7-423a-a16c-6fe3dd19bcc2", "c2f12b89-4bb2-4dc4-aab8-e9a71289de19", "b09720fc-5cf9-408b-9ee1-439de7820fab", "d8a30cb3-446b-48b8-9b8e-b2cf3c5a3e82" : Return True
            End Select
            Return False
        End Function

        ''' <summary>
        ''' A sent SMS completes to one status GUID; every other icon returns the other.
        ''' </summary>
        Public Overrides Function GetStatusCompletedGUID() As String
            Select Case CType(Me.Properties.Item("Activity_Icon_Dimension_ID").Value, Long)
                Case Constants.Activities.Dimensions.SmsIconSent.ID
                    Return "bf9c5383-1cc9-4124-99e1-db4a65ec3fd5"
                Case Else
                    Return "e8b8d56c-e651-48c8-9aa2-169380be1dc6"
            End Select
        End Function

        ''' <summary>
        ''' Silently validates Activity_To and reports whether the SMS may be sent: it needs
        ''' recipients and must be assigned to the current user, unless that user is an admin or API
        ''' user. The send menu tooltip is set as a side effect.
        ''' </summary>
        Protected Overridable ReadOnly Property IsSendable() As Boolean
            Get
                Dim mnuItem As Tools.MenuItem = Me.Menus.FindMenuItem("sendemailnow")
                Try
                    ' ValidateSmsNumbers is called with silent=True, so it throws rather than
                    ' showing history messages; it also normalises Activity_To unless that is
                    ' read-only.
                    ValidateSmsNumbers(Me.Properties("Activity_To"), True)
                Catch ex As ArgumentException
                    ' ParamName holds the full error text built by the validator, and it becomes
                    ' the tooltip key.
                    If mnuItem IsNot Nothing Then mnuItem.SetToolTipTextKey(ex.ParamName)
                    Return False
                End Try
                If mnuItem IsNot Nothing Then mnuItem.SetToolTipTextKey("SendEmail")
                ' An empty Activity_To is not sendable even when validation passed, since the
                ' validator accepts an empty list.
                Return CStr(Me.Properties("Activity_To").Value) <> "" AndAlso (CType(Me.Properties("Activity_AssignedTo_Personnel_ID").Value, Long) = Me.Portal.User.ID OrElse Me.Portal.User.IsAdmin OrElse Me.Portal.User.IsAPIUser)
            End Get
        End Property

        ''' <summary>
        ''' Editable means the icon is draft or error; the other icon values count as not editable.
        ''' </summary>
        Public ReadOnly Property IsEditable() As Boolean
            Get
                Return CType(Me.Properties.Item("Activity_Icon_Dimension_ID").Value, Long) = Constants.Activities.Dimensions.SmsIconDraft.ID OrElse _
                    CType(Me.Properties.Item("Activity_Icon_Dimension_ID").Value, Long) = Constants.Activities.Dimensions.SmsIconError.ID
            End Get
        End Property

        ''' <summary>
        ''' Opens the item read-only and returns the first non-empty cell-phone property value after
        ''' sorting the property names, or "" when there is none.
        ''' </summary>
        Private Function GetReceiverCellNumber(ByVal ID As Long) As String
            Dim Adr As String = ""
            Dim bi As BusinessItem = Nothing
            Try
                bi = Me.OpenItem(ID, BusinessItem.OpenStyle.OpenReadOnly, Nothing)
                Dim lstMobiles As New ArrayList
                ' Only properties flagged as cell phone with a non-empty display value are
                ' candidates.
                For Each p As BusinessProperty In bi.Properties.GetProperties()
                    If p.IsCellPhone AndAlso p.DisplayValue() <> "" Then lstMobiles.Add(p.Name)
                Next
                ' The sort is by property name, so of "X_Mobile1" and "X_Mobile2" both filled,
                ' "X_Mobile1" wins.
                lstMobiles.Sort()
                If lstMobiles.Count > 0 Then Adr = bi.Properties(CStr(lstMobiles(0))).DisplayValue()
                bi.Close()
            Finally
                If bi IsNot Nothing Then bi.Close()
            End Try
            Return Adr
        End Function

        ''' <summary>
        ''' Adds the cell number of the item linked in a property as a recipient: as a tag when the
        ''' form is visible, otherwise into Recipients and Activity_To. A recipient with the same
        ''' item ID or the same number is not added twice.
        ''' </summary>
        Private Sub AddReceiver(ByVal PropName As String, ByVal Browse As Boolean)
            ' Nothing happens while a TagAdding event is being handled, which avoids a second tag
            ' for an item just picked.
            If m_tagAdding Then Exit Sub
            Dim tiPropName As String = "Activity_To"
            Dim Prop As BusinessProperty = Nothing
            ' Takes either the full property name or the short form, which becomes "Activity_" &
            ' name & "_ID"; for example "Account" maps to "Activity_Account_ID".
            If PropName.StartsWith("Activity_") Then Prop = Me.Properties(PropName) Else Prop = Me.Properties("Activity_" & PropName & "_ID")
            ' With Browse set the method returns after resolving the property, so it adds nothing.
            If Browse Then Exit Sub
            Dim ID As Long = CType(Prop.Value, Long)
            ' An empty link or an item without a cell number adds nothing.
            If ID = 0 Then Exit Sub
            Dim EmailAddress As String = Me.GetReceiverCellNumber(ID)
            If EmailAddress = "" Then Exit Sub
            If Me.Visible Then
                Dim emailTagInputControl As OblaTec.BW2Browser.Controls.TagInputControl = Me.GetPhoneNumberTagInputControl
                Dim found As Boolean = False
                ' Duplicates are matched by item ID or by number, ignoring case.
                For Each ti As OblaTec.BW2Browser.Controls.TagInput In emailTagInputControl.Tags
                    If ti.ItemID = ID Then
                        found = True
                        Exit For
                    End If
                    If String.Equals(ti.CustomString("Email"), EmailAddress, StringComparison.InvariantCultureIgnoreCase) Then
                        found = True
                        Exit For
                    End If
                Next
                If found = False Then
                    Try
                        emailTagInputControl.AddTag(Me.CreateEmailTagInputFromID(ID, EmailAddress))
                    Catch
                    End Try
                End If
                emailTagInputControl = Nothing
            Else
                Dim found As Boolean = False
                For Each recipient As OblaTec.BW2Browser.Controls.TagInput In Me.Recipients.TagInputs
                    If recipient.ItemID = ID Then
                        found = True
                        Exit For
                    End If
                    If String.Equals(recipient.CustomString("Email"), EmailAddress, StringComparison.InvariantCultureIgnoreCase) Then
                        found = True
                        Exit For
                    End If
                Next
                If found = False Then
                    ' Without a form, the collection is the source of truth and Activity_To is
                    ' rebuilt from all its numbers joined with ";", the same format
                    ' EmailTagsToString produces.
                    Me.Recipients.Add(Me.CreateEmailTagInputFromID(ID, EmailAddress))
                    Dim EmailAddresses As String = ""
                    For Each ti As OblaTec.BW2Browser.Controls.TagInput In Recipients.TagInputs
                        Dim email As String = ti.CustomString("Email")
                        If Trim(email) <> "" Then
                            If EmailAddresses <> "" Then EmailAddresses &= ";"
                            EmailAddresses &= email
                        End If
                    Next
                    Me.Properties(tiPropName).Value = EmailAddresses
                End If
            End If
        End Sub

        ''' <summary>
        ''' Removes the recipient belonging to the item in the given property, matched by item ID
        ''' only; without a form, Activity_To is then rebuilt from the remaining recipients.
        ''' </summary>
        Private Sub RemoveReceiver(ByVal PropName As String)
            If m_tagAdding Then Exit Sub
            Dim tiPropName As String = "Activity_To"
            Dim Prop As BusinessProperty = Nothing
            If PropName.StartsWith("Activity_") Then Prop = Me.Properties(PropName) Else Prop = Me.Properties("Activity_" & PropName & "_ID")
            Dim ID As Long = CType(Prop.Value, Long)
            ' An empty link has nothing to remove.
            If ID = 0 Then Exit Sub

            If Me.Visible Then
                Dim emailTagInputControl As OblaTec.BW2Browser.Controls.TagInputControl = Me.GetPhoneNumberTagInputControl
                Dim ti As OblaTec.BW2Browser.Controls.TagInput = Nothing
                For Each tti As OblaTec.BW2Browser.Controls.TagInput In emailTagInputControl.Tags
                    If tti.ItemID = ID Then
                        ti = tti
                        Exit For
                    End If
                Next
                If ti IsNot Nothing Then
                    Try
                        emailTagInputControl.RemoveTag(ti)
                    Catch
                    End Try
                End If
                emailTagInputControl = Nothing
            Else
                ' Activity_To is only rewritten when the collection actually removed an entry.
                If Me.Recipients.Remove(ID) IsNot Nothing Then
                    Dim EmailAddresses As String = ""
                    For Each ti As OblaTec.BW2Browser.Controls.TagInput In Recipients.TagInputs
                        Dim email As String = ti.CustomString("Email")
                        If Trim(email) <> "" Then
                            If EmailAddresses <> "" Then EmailAddresses &= ";"
                            EmailAddresses &= email
                        End If
                    Next
                    Me.Properties(tiPropName).Value = EmailAddresses
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True only for an individual account that has a salutation, and writes the
        ''' account's phone number into the ByRef argument whenever the account is individual. Any
        ''' error is logged and gives False.
        ''' </summary>
        Private Function HasAccountInfo(Optional ByRef phoneNumber As String = "") As Boolean
            Try
                Dim id As Long = 0
                ' A ResolveID value means the account is not saved yet, so there is no row to
                ' read.
                If TypeOf Me.Properties("Activity_Account_ID").Value Is BW2Browser.BusinessObjects.ResolveID Then Return False
                id = CLng(Me.Properties("Activity_Account_ID").Value)
                If id Then
                    ' Unlike the other queries here, COALESCE has no NULLIF, so an empty Mobile1
                    ' string is returned as it is rather than falling back to Mobile2.
                    Dim table As Tools.Table = Me.Portal.GetTableNoCacheUpdate("SELECT Account_IsIndividualAccount, COALESCE(Account_Mobile1, Account_Mobile2) AS PhoneNumber, Account_Salutation FROM terpAccounts WHERE Account_ID = " & id)
                    ' No row, or a non-individual account, leaves the phone number unchanged and
                    ' returns False.
                    If table.RowCount > 0 AndAlso CBool(table.GetValue(0, 0)) Then
                        phoneNumber = CStr(table.GetValue(0, 1))
                        Return String.IsNullOrEmpty(CStr(table.GetValue(0, 2))) = False
                    End If
                End If
            Catch ex As Exception
                Me.Portal.Trace.Log(ex, Me)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Replaces every occurrence of the salutation mark in the SMS text, ignoring case, with
        ''' the letter salutation with its trailing line breaks trimmed. Nothing changes when no
        ''' salutation is produced or the mark does not occur; errors are only logged.
        ''' </summary>
        Private Sub ReplaceSalutation(ByVal ID As Long)
            Try
                Dim salutation As String = GetLetterSalutation(True, Nortavex.Business.Common.SalutationType.Letter)
                If String.IsNullOrEmpty(salutation) Then Exit Sub
                ' Trailing CR and LF characters are trimmed off because the salutation is put
                ' inline into the SMS text.
                salutation = salutation.TrimEnd((Chr(13) & Chr(10)).ToCharArray())

                Me.OnPropertyNeedsData("Activity_Remarks")
                Dim smsText As String = CStr(Me.Properties("Activity_Remarks").Value)

                ' The text is loaded first; the property is only written when the mark is actually
                ' found.
                If Not String.IsNullOrEmpty(smsText) AndAlso smsText.IndexOf(m_SalutationMark, StringComparison.InvariantCultureIgnoreCase) >= 0 Then
                    smsText = Replace(smsText, m_SalutationMark, salutation, , , CompareMethod.Text)
                    Me.Properties("Activity_Remarks").Value = smsText
                End If
            Catch ex As Exception
                Me.Portal.Trace.Log("Could not set sms salutation: " & ex.Message, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Writes a new draft copy of this SMS into the given script, copies its item links and
        ''' additional relations, and returns the copy's GUID so it can be opened after the script
        ''' executes.
        ''' </summary>
        Protected Overridable Function CreateEmailCopy(ByVal dbs As DBScript, ByVal toEmailAddress As String) As String
            Dim init As New Hashtable
            init.Add("Activity_Icon_Dimension_ID", Constants.Activities.Dimensions.SmsIconDraft.ID)
            ' The copy starts as a draft with the same status GUID that OnCreate gives new items,
            ' and with no embedded-pictures document.
            init.Add("Activity_Status_Dimension_ID", Me.Portal.GetItemIDbyGUID("6bb33b56-32f7-423a-a16c-6fe3dd19bcc2"))
            init.Add("Activity_EmbeddedPictures_Document_ID", 0)
            Dim eMail As Sms = DirectCast(Me.CreateItemCopy(init), Sms)
            ' Nothing keeps the recipients copied by CreateItemCopy; a string replaces them.
            If toEmailAddress IsNot Nothing Then eMail.Properties("Activity_To").Value = toEmailAddress
            eMail.Properties("Activity_Item_ID").Value = Me.Properties("Activity_Item_ID").Value
            eMail.Properties("Activity_Activity_ID").Value = Me.Properties("Activity_Activity_ID").Value
            ' The copy is invisible, so its recipient tags are built from the string here in order
            ' for its save to write recipient rows.
            eMail.FillTagsFromRecipientString(CStr(eMail.Properties("Activity_To").Value))
            eMail.SaveToDBScript(dbs, False)
            ' The relations are read from this item's saved rows and recreated for the copy.
            Dim tAdditionalRelations As Tools.Table = Me.Portal.GetTable("SELECT * FROM terpItemsAdditionalRelations WHERE ItemAdditionalRelation_Item_ID = " & CType(Me.ID, String))
            For x As Integer = 0 To tAdditionalRelations.Rows.Count - 1
                Dim itemAdditionalRelation As BusinessObjects.BusinessItem = Me.Portal.CreateItem(Me.Portal.GetItemGUIDbyID(CLng(tAdditionalRelations.GetValue(x, "ItemAdditionalRelation_BOID"))), False)
                itemAdditionalRelation.Properties("ItemAdditionalRelation_Related_Item_ID").Value = tAdditionalRelations.GetValue(x, "ItemAdditionalRelation_Related_Item_ID")
                ' The copy has no ID until the script runs, so its UniqueId is wrapped in a
                ' ResolveID to be resolved within the same script.
                itemAdditionalRelation.Properties("ItemAdditionalRelation_Item_ID").Value = New BusinessObjects.ResolveID(eMail.UniqueId)
                itemAdditionalRelation.SaveAndCloseToDBScript(dbs, False)
            Next
            eMail.CloseToDBScript(dbs)
            ' The GUID stays valid once the script has executed, which SendNewSms relies on to
            ' open the copy.
            Return eMail.GUID
        End Function


        ''' <summary>
        ''' Marks the SMS as read, renders it to an HTML file and loads it in a hidden browser
        ''' control; printing starts from DocumentCompleted.
        ''' </summary>
        <CallableAction(CType(5, CallableActionMode))> _
        Public Sub PrintEmail()
            Me.ItemRead = True
            Dim pathSMS As String = MakeEmailForPrint(Pictures)
            If System.IO.File.Exists(pathSMS) Then
                Dim browser As New System.Windows.Forms.WebBrowser With {.Visible = False}
                Dim appContext As IApplicationContext = Nortavex.ContainerFactory.GetItem(Of IApplicationContext)(Nothing)
                ' Parented to the main form from the application context so the print preview
                ' dialog has an owner window.
                browser.Parent = appContext.MainForm
                AddHandler browser.DocumentCompleted, AddressOf PrintEmail
                browser.Navigate(pathSMS)
            End If
        End Sub

        ''' <summary>
        ''' Runs when the HTML has loaded: shows the print preview and then disposes the hidden
        ''' browser.
        ''' </summary>
        Private Sub PrintEmail(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs)
            Dim browser As System.Windows.Forms.WebBrowser = DirectCast(sender, System.Windows.Forms.WebBrowser)
            browser.ShowPrintPreviewDialog()
            AddHandler browser.DocumentCompleted, AddressOf PrintEmail
            browser.Dispose()
        End Sub

        ''' <summary>
        ''' Loads the SMS row and its related items in one snapshot call, renders the properties
        ''' table to HTML and writes it with its pictures under the temp "PrintPreview" folder,
        ''' returning the main file path.
        ''' </summary>
        Private Function MakeEmailForPrint(ByVal pictures As Dictionary(Of String, Byte())) As String
            Dim tables As New Dictionary(Of String, Tools.Table)

            Dim strProperties As String = "SELECT Activity_ID,Activity_BOID,Activity_Project_ID,Activity_Account_ID,Activity_AccountContact_ID,Activity_Status_Dimension_ID,Activity_Icon_Dimension_ID,Activity_DateStart,Activity_DateEnd,Activity_Subject,Activity_Remarks,Activity_Keywords,Activity_From,Activity_To,Activity_AssignedTo_Personnel_ID,Activity_AssignedTo_Team_ID,Activity_AssignedFrom_Personnel_ID,Activity_Headers,Activity_RecycleBin,Activity_DateRecycleBin,Activity_RecycleBin_User_ID,Activity_RecycleProperties,Activity_EmbeddedPictures_Document_ID,Activity_Folder_Dimension_ID FROM terpActivities WHERE Activity_ID=" & CType(Me.ID, String)
            Dim strRelated As String = "SELECT ItemAdditionalRelation_Related_Item_ID, Item_BOID AS ItemAdditionalRelation_Related_Item_BOID FROM terpItemsAdditionalRelations INNER JOIN tbw2Items ON Item_ID=ItemAdditionalRelation_Related_Item_ID WHERE ItemAdditionalRelation_Item_ID=" & CType(Me.ID, String)

            Dim commands() As String = {strProperties, strRelated}

            ' Both commands run in one call; the second argument scales with the number of
            ' commands.
            Dim tables1 As Tools.Table() = Me.Portal.GetTablesNoCacheUpdateSnapshot(1, 5000 * commands.Length, commands)

            tables.Add("properties", tables1(0))

            Dim html As String = GetEmailContentForPrint(tables, pictures)

            ' Files go to a fixed subfolder of the portal temp path.
            Dim errFilePath As String = IO.Path.Combine(Me.Portal.TempPath, "PrintPreview\")
            Return Tools.HtmlHelper.DocumentToFiles(html, errFilePath, False, pictures)
        End Function

        ''' <summary>
        ''' Joins three HTML parts into one document with embedded pictures: the header table, a
        ''' horizontal rule, and the text body.
        ''' </summary>
        Private Function GetEmailContentForPrint(ByVal tables As Dictionary(Of String, Tools.Table), ByVal pictures As Dictionary(Of String, Byte())) As String
            Dim strTitle As String = Me.GetEmailTitle(tables)
            ' A one-row table whose only visible border is a 1px black bottom line, used as the
            ' rule between header and body.
            Dim strSeparator As String = "<html><body><table width=""100%""><tr><td style=""border-top:0px #FFFFFF solid;border-right:0px #FFFFFF solid;border-bottom:1px #000000 solid;border-left:0px #FFFFFF solid""><span style=""font-size:1pt;"">&nbsp;</span></td></tr></table></body></html>"
            Dim strBody As String = Me.GetEmailBody(tables("properties"))

            Dim html() As String = {strTitle, strSeparator, strBody}

            Return Nortavex.Controls.FormattedTextConverter.MergeHtmlContent(html, pictures)
        End Function

        ''' <summary>
        ''' Builds the header table: the combined sender and time line is written as a plain row,
        ''' every other entry as a caption and value pair, and the table is set to two columns.
        ''' </summary>
        Private Function GetEmailTitle(ByVal tables As Dictionary(Of String, Tools.Table)) As String
            Dim buffer As New System.Text.StringBuilder

            Search.PreviewBase.HtmlAppendTableStart(buffer)
            For Each kvp As KeyValuePair(Of String, String) In Me.GetEmailHeaderProperties(tables("properties"))
                If kvp.Key.Equals("Activity_From") Then
                    Search.PreviewBase.HtmlAppendTableRowStart(buffer)
                    buffer.Append(kvp.Value)
                    Search.PreviewBase.HtmlAppendTableRowEnd(buffer)
                Else
                    Search.PreviewBase.HtmlAppendProperty(buffer, Me.GetCaptionByKey(kvp.Key), kvp.Value)
                End If
            Next
            Search.PreviewBase.HtmlAppendTableEnd(buffer)
            Return Search.PreviewBase.ReplaceMaxColsCount(buffer.ToString(), 2)
        End Function

        ''' <summary>
        ''' The SMS text is converted to HTML for the print body.
        ''' </summary>
        Private Function GetEmailBody(ByVal table As Tools.Table) As String
            Return Nortavex.Controls.FormattedTextConverter.ConvertToHtml(CStr(table.GetValue("Activity_Remarks")))
        End Function

        ''' <summary>
        ''' Collects the printable header values in display order: sender with time range, the
        ''' links, keywords, and assignees that are not the current user. Empty values are left out
        ''' by AddPrintData.
        ''' </summary>
        Private Function GetEmailHeaderProperties(ByVal table As Tools.Table) As Dictionary(Of String, String)
            Dim lst As New Dictionary(Of String, String)
            Dim strFrom As String = CStr(table.GetValue("Activity_From"))

            ' Dates are read from row 0; a missing date compares equal to Nothing, the default
            ' Date value.
            Dim starttime As Date = CDate(table.GetValue(0, "Activity_DateStart"))
            Dim endtime As Date = CDate(table.GetValue(0, "Activity_DateEnd"))
            Dim strWhen As String = ""
            ' For example a start and end at 09:30 and 10:00 on the same day print the day pattern
            ' with year, then " 09:30 - 10:00". A start at midnight prints no time.
            If starttime <> Nothing Then
                strWhen = Web.HttpUtility.HtmlEncode(Format(starttime, "ddd, dd.MM."))
                ' The start year is printed when the years differ or both dates are the same day;
                ' within the same year across days only the end shows the year.
                If starttime.Year <> endtime.Year OrElse endtime.Date = starttime.Date Then
                    strWhen &= Format(starttime, "yyyy")
                End If
                If starttime.TimeOfDay.TotalMinutes > 0 Then
                    strWhen &= Web.HttpUtility.HtmlEncode(Format(starttime, " HH:mm"))
                End If
            Else
                strWhen = "(" & GetCaptionByKey("NoStartDate") & ")"
            End If
            ' A different end day prints the full end date, plus its time if it is not midnight.
            If endtime <> Nothing Then
                If endtime.Date = starttime.Date Then
                    If endtime.TimeOfDay.TotalMinutes Then
                        strWhen &= " - " & Web.HttpUtility.HtmlEncode(Format(endtime, "HH:mm"))
                    End If
                Else
                    strWhen &= " - " & Web.HttpUtility.HtmlEncode(Format(endtime, "ddd, dd.MM.yyyy"))
                    If endtime.TimeOfDay.TotalMinutes > 0 Then
                        strWhen &= Web.HttpUtility.HtmlEncode(Format(endtime, " HH:mm"))
                    End If
                End If
            End If

            ' The time text is appended to the sender after ", ", or stands alone when there is no
            ' sender.
            If strFrom = "" Then
                strFrom = strWhen
            ElseIf strWhen <> "" Then
                strFrom &= ", " & strWhen
            End If

            If strFrom <> "" Then lst.Add("Activity_From", strFrom)


            AddPrintData(lst, "Activity_Project_ID", table)
            AddPrintData(lst, "Activity_Account_ID", table)
            AddPrintData(lst, "Activity_AccountContact_ID", table)
            AddPrintData(lst, "Activity_Keywords", table)
            ' Assignees equal to the current user are left out of the printout.
            If CLng(table.GetValue(0, "Activity_AssignedTo_Personnel_ID")) <> Me.Portal.User.ID Then
                AddPrintData(lst, "Activity_AssignedTo_Personnel_ID", table)
            End If
            AddPrintData(lst, "Activity_AssignedTo_Team_ID", table)
            AddPrintData(lst, "Activity_To", table)
            If CLng(table.GetValue(0, "Activity_AssignedFrom_Personnel_ID")) <> Me.Portal.User.ID Then
                AddPrintData(lst, "Activity_AssignedFrom_Personnel_ID", table)
            End If
            Return lst
        End Function

        ''' <summary>
        ''' Adds the formatted value under the property name only when it is not empty, so the
        ''' header never shows empty rows.
        ''' </summary>
        Private Sub AddPrintData(ByVal buf As Dictionary(Of String, String), ByVal propName As String, ByVal table As Tools.Table)
            Dim value As String = GetPropertyValue(propName, table.GetValue(propName))
            If String.IsNullOrEmpty(value) = False Then buf.Add(propName, value)
        End Sub

        ''' <summary>
        ''' Names ending in "_ID" or "_BOID" are shown as the item's medium text, everything else as
        ''' its string form; non-empty results are converted to HTML.
        ''' </summary>
        Private Function GetPropertyValue(ByVal PropName As String, ByVal Value As Object) As String
            Dim x As String = ""
            If Value IsNot Nothing Then
                If PropName.EndsWith("_ID", StringComparison.InvariantCultureIgnoreCase) OrElse PropName.EndsWith("_BOID", StringComparison.InvariantCultureIgnoreCase) Then
                    x = Me.Portal.Cache.GetItemTextMedium(CLng(Value))
                Else
                    x = Value.ToString()
                End If
            End If
            If String.IsNullOrEmpty(x) = False Then
                x = Nortavex.Controls.FormattedTextConverter.ConvertToHtml(x)
            End If
            Return x
        End Function

        ''' <summary>
        ''' Creates a draft copy inside a transaction, executes it and opens the copy for writing;
        ''' any failure is logged and shown, and nothing is opened.
        ''' </summary>
        <CallableAction(CallableActionMode.Interactive)> _
        Public Overridable Sub SendNewSms()
            Try
                Dim id As String = Nothing
                Using dbs As DBScript = Me.Portal.CreateDBScript()
                    ' The commit is tied to Execute, so the copy and its relations are written
                    ' together or not at all.
                    dbs.AddBeginTransaction()
                    dbs.AddCommitAllTransactionsOnExecute()
                    id = CreateEmailCopy(dbs, Nothing)
                    dbs.Execute()
                End Using
                Me.Portal.OpenItem(id, BusinessItem.OpenStyle.OpenForWrite).Show()
            Catch ex As Exception
                Me.Portal.Trace.Log(ex, "Failed to create an email copy", Me)
                Me.MsgBox("Failed to create an email copy: " & ex.Message, "error", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly)
            End Try
        End Sub

        ''' <summary>
        ''' Interactive send: checks required text, recipients and, for one private dimension value,
        ''' a project; validates the numbers, then moves the SMS to outbox and saves and closes it.
        ''' Missing data is reported through OnDataException.
        ''' </summary>
        <CallableAction(CallableActionMode.Interactive)> _
        Public Overridable Sub SendSms()
            Try
                If CStr(Me.Properties("Activity_To").Value) = String.Empty Then Throw New BW2DataMissingException(Me.Properties("Activity_To"), Nothing, Nothing)
                If CStr(Me.Properties("Activity_Remarks").Value) = String.Empty Then Throw New BW2DataMissingException(Me.Properties("Activity_Remarks"), Nothing, Nothing)
                ' The same private dimension GUID that makes the project required in
                ' OnPropertyChanged; without a project the send is refused here.
                If CType(Me.Properties("Activity_Private_Dimension_ID").Value, Long) = Me.Portal.GetItemIDbyGUID("faaac25d-3c33-4979-96c5-6f501a0b9697") AndAlso CLng(Me.Properties("Activity_Project_ID").Value) = 0 Then Throw New BW2DataMissingException(Me.Properties("Activity_Project_ID"), Nothing, Nothing)

                Try
                    ' Silent mode throws, and the message shown is the validator's full error text
                    ' carried in ParamName.
                    ValidateSmsNumbers(Me.Properties("Activity_To"), True)
                Catch ex As ArgumentException
                    Me.MsgBox(ex.ParamName, "InvalidData", MessageBoxStyle.Exclamation, MessageBoxButtonStyle.OKOnly)
                    Return
                End Try

                ' Setting the outbox icon makes OnSaveInternal stamp the pending-send time during
                ' SaveAndClose.
                If Me.IsSendable Then
                    Me.Properties("Activity_Icon_Dimension_ID").Value = Constants.Activities.Dimensions.SmsIconOutbox.ID
                    Me.Properties("Activity_Status_Dimension_ID").Value = "b09720fc-5cf9-408b-9ee1-439de7820fab"
                    Me.SaveAndClose()
                Else
                    Me.MsgBox("CantSendNow", "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly)
                End If
            Catch dex As BW2Browser.BusinessObjects.BW2DataException
                Me.OnDataException(dex, False)
            End Try
        End Sub

        ''' <summary>
        ''' Script variant for non-interactive callers: the same required checks, but saving goes
        ''' into the given script and an unsendable SMS throws instead of showing a message.
        ''' </summary>
        Public Overridable Sub SendSms(ByVal DBS As DBScript)
            If CStr(Me.Properties("Activity_To").Value) = "" Then Throw New BW2DataMissingException(Me.Properties("Activity_To"), Nothing, Nothing)
            If CStr(Me.Properties("Activity_Remarks").Value) = String.Empty Then Throw New BW2DataMissingException(Me.Properties("Activity_Remarks"), Nothing, Nothing)
            ' IsSendable runs the silent validation itself and returns False for bad numbers, so
            ' those also end in the exception.
            If Me.IsSendable Then
                Me.Properties("Activity_Icon_Dimension_ID").Value = Constants.Activities.Dimensions.SmsIconOutbox.ID
                Me.Properties("Activity_Status_Dimension_ID").Value = "b09720fc-5cf9-408b-9ee1-439de7820fab"
                Me.SaveAndCloseToDBScript(DBS, False)
            Else
                Throw New BW2Exception("NOT SENDABLE")
            End If
        End Sub

        ''' <summary>
        ''' Checks a raw string with the same trimming, unquoting and empty-entry rules as the
        ''' property overload, but writes nothing back and shows no message. An empty string is
        ''' valid; DataAvailable uses it for typed text.
        ''' </summary>
        Public Function ValidateSmsNumbers(ByVal SmsNumbersList As String) As Boolean
            If SmsNumbersList = "" Then Return True
            Dim strLst() As String = Split(SmsNumbersList, ";")
            Dim strPos As Integer = 0
            Dim nonConformingNumber As Boolean = False
            For i As Integer = 0 To strLst.GetUpperBound(0)
                strLst(strPos) = Trim(strLst(i))
                ' One pair of surrounding single quotes is removed before the canonical-form
                ' check, so "'A'" is tested as "A".
                If strLst(strPos).StartsWith("'") AndAlso strLst(strPos).EndsWith("'") Then strLst(strPos) = Trim(strLst(strPos).Substring(1, strLst(strPos).Length - 2))

                If strLst(strPos) <> "" Then
                    If nonConformingNumber = False AndAlso Not m_phoneNumberConverter.IsInCanonicalForm(strLst(strPos)) Then
                        nonConformingNumber = True
                    End If
                    strPos = strPos + 1
                End If
            Next

            ' True only when every non-empty entry is in canonical form.
            Return nonConformingNumber = False
        End Function

    End Class

End Namespace
