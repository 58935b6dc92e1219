' Drives a mail distribution list form, which has a tree grid of entries, a toolbar menu for
' adding them and a computed e-mail column. OnCreate builds the "MailListEntries" menu and lets
' subclasses fill it, and OnLayout binds the grid. The grid's "Custom" menu query then copies that
' menu's children onto the grid toolbar. Choosing an item keyed "AddListEntry:<type>" saves the
' list if it is new, opens a multi-select browse that excludes items already listed, and saves one
' relation entry for each accepted item. After each grid refresh the Runtime_Email column is
' filled row by row, and a flag blocks re-entry while that runs.
Imports OblaTec.BusinessSuite.BusinessRules
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Controls
Imports OblaTec.BW2Browser.Forms
Imports OblaTec.BW2Browser.Tools

Namespace Activities

    Public MustInherit Class MailDistributionListBase
        Inherits BusinessSuiteBase

        ''' <summary>
        ''' Name of the entry grid in the host layout; used both to fetch the control and to pick
        ''' out its events in OnControlEvent.
        ''' </summary>
        Private Const TGMailListItemsName As String = "TGMailListEntries"

        ''' <summary>
        ''' Key of the business object info used to create every new list entry in AddMailListEntry.
        ''' </summary>
        Private Const MailDistributionListEntryGUID As String = "9a46f086-e533-42e3-889b-23b635c117b3"

        ''' <summary>
        ''' Assigned in OnLayout; WithEvents lets GridDataRefreshedHandler receive DataRefreshed.
        ''' </summary>
        Protected WithEvents m_tgList As TreeGrid
        ''' <summary>
        ''' True only while SetEmail runs, so a refresh raised during it does not start SetEmail
        ''' again.
        ''' </summary>
        Private updatingGrid As Boolean = False

        Protected Overrides Sub OnCreate()
            MyBase.OnCreate()
            ' The menu must exist before the grid first queries its toolbar, because
            ' ConfigureToolbarButtons reads its children.
            InitToolbarButtons()
        End Sub

        Protected Overrides Sub OnLayout()
            MyBase.OnLayout()
            m_tgList = DirectCast(Host.Control(TGMailListItemsName), BW2Browser.Controls.TreeGrid)
        End Sub

        Protected Overrides Sub OnControlEvent(sender As Control, e As ControlEventArg)
            MyBase.OnControlEvent(sender, e)

            Select Case e.Name
                Case "CheckContainerVisibility"

                    ' On a read-only form, a non-admin who would see the key data container at a
                    ' non-zero protection level is lowered to read access.
                    If e.StringArgument("ContainerName") = "ContainerKeyDataInfo" AndAlso Me.ReadOnly AndAlso Portal.User.IsAdmin = False AndAlso
                        CByte(e.Argument("ProtectionLevel")) <> 0 Then
                        e.Argument("ProtectionLevel") = RoleProtector.ProtectionLevel.Read
                    End If

            End Select

            Select Case sender.Name
                Case TGMailListItemsName
                    ' Hides the grid's built-in new-item entry; entries are added only through the
                    ' AddListEntry menu items.
                    If TypeOf e Is BW2Browser.Controls.TreeGrid.QueryHideNewItemMember Then
                        With DirectCast(CObj(e), BW2Browser.Controls.TreeGrid.QueryHideNewItemMember)
                            .Handled = True
                            .Show = False
                        End With
                        Return
                    End If

                    If TypeOf e Is BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled Then
                        ' Toolbar buttons are enabled only when the form is editable.
                        ConfigureToolbarButtons(DirectCast(sender, BW2Browser.Controls.TreeGrid), e, "AddListEntry", "MailListEntries", Not Me.ReadOnly)
                    End If
            End Select
        End Sub

        Protected Overrides Sub OnMenuItemClick(key As String, button As System.Windows.Forms.MouseButtons)
            MyBase.OnMenuItemClick(key, button)

            ' Subclasses add keys of the form "AddListEntry:<type>" in OnInitToolbarButtons.
            If key.StartsWith("AddListEntry:") Then
                AddMailListEntry(key)
            End If
        End Sub

        Private Sub InitToolbarButtons()
            Try
                ' Failures are logged rather than rethrown, so form creation continues with no add
                ' menu.
                Dim m As MenuItem = Menus.Add("MailListEntries", "", "new", "")
                OnInitToolbarButtons(m)
            Catch ex As Exception
                Portal.Trace.Log(ex, Me)
            End Try
        End Sub

        ''' <summary>
        ''' Default adds nothing, which leaves the toolbar with only the disabled marker button.
        ''' </summary>
        Protected Overridable Sub OnInitToolbarButtons(ByRef mi As MenuItem)
        End Sub

        Protected Sub ConfigureToolbarButtons(tg As TreeGrid,
                                              e As ControlEventArg,
                                              actionName As String,
                                              menuItemName As String,
                                              enabled As Boolean,
                                              Optional showCaption As Boolean = False)
            ' Only the "Custom" query acts. The disabled actionName button marks the toolbar as
            ' filled, so the children are copied once and the enabled flag stays as it was on that
            ' first query.
            Dim qme As TreeGrid.QueryMenuItemEnabled
            qme = DirectCast(CObj(e), BW2Browser.Controls.TreeGrid.QueryMenuItemEnabled)

            Select Case qme.Key
                Case "Custom"
                    If Not tg.ToolBar.Exists(actionName) Then

                        tg.ToolBar.Add(actionName, 0, "", "", 0)
                        tg.ToolBar.Item(actionName).Enabled = False

                        e.Handled = True
                        Dim mi As MenuItem() = Menus.Item(menuItemName).GetChildren()
                        For Each m As MenuItem In mi
                            m.Enabled = enabled
                            tg.ToolBar.AddAtPosition(m, 0, showCaption, 0)
                        Next
                    End If
            End Select
        End Sub

        Private Sub GridDataRefreshedHandler(sender As TreeGrid) Handles m_tgList.DataRefreshed
            If updatingGrid Then Return
            SetEmail(sender)
        End Sub

        ''' <summary>
        ''' For each row, reads the related item id, asks the e-mail address service for its address
        ''' and writes it into Runtime_Email, then refreshes the grid locally. Finally clears the
        ''' flag even if a lookup throws.
        ''' </summary>
        Private Sub SetEmail(sender As TreeGrid)
            Try
                updatingGrid = True

                Dim tbl As Table = sender.InnerTable

                If tbl IsNot Nothing AndAlso tbl.RowCount > 0 Then
                    For i As Integer = 0 To tbl.RowCount - 1
                        Dim email As String = String.Empty
                        Dim relatedItemId As Long = CLng(tbl.GetValue(i, "MailDistributionListRelation_Related_Item_ID"))
                        email = Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Common.IEmailAddressService)(Nothing).GetItemEmailAddress(relatedItemId)
                        tbl.SetValue(i, "Runtime_Email", email)
                    Next
                End If

                ' Runs even when the table is empty or missing.
                sender.RefreshDataLocal()
            Finally

                updatingGrid = False
            End Try
        End Sub


        Private Sub AddMailListEntry(key As String)
            If Me.ReadOnly Then Return
            ' "AddListEntry:" is 13 characters, so "AddListEntry:abc" yields the type "abc".
            Dim stEntryType As String = key.Substring(13)
            Dim result As MessageBoxButton

            Try
                ' Saves a new list first so entries have a parent id; an empty name throws, and
                ' the Catch below shows that as a message.
                Dim ID As Long = GetDistributionListId()
                Application.Hourglass()

                ' The seed 0 keeps the list valid when the grid is empty; rows with ids 5 and 9
                ' give "([{IDFIELD}] NOT IN (0,5,9))".
                Dim sqlExclude As String = "([{IDFIELD}] NOT IN (0"
                Dim tg As TreeGrid = DirectCast(Host.Control(TGMailListItemsName), BW2Browser.Controls.TreeGrid)
                Dim tbl As Table = tg.InnerTable
                If tbl IsNot Nothing AndAlso tbl.RowCount > 0 Then
                    For tblIndex As Integer = 0 To tbl.RowCount - 1
                        sqlExclude = sqlExclude & "," & CStr(CLng(tbl.GetValue(tblIndex, "MailDistributionListRelation_Related_Item_ID")))
                    Next
                End If
                sqlExclude = sqlExclude & "))"

                Dim lstBP As Long() = Host.BusinessItem.BrowseMultiSelect(stEntryType, sqlExclude, "", result, Nothing)

                ' Nothing is added unless the browse ends with OK and at least one item is chosen.
                If result = MessageBoxButton.OK AndAlso lstBP.Length > 0 Then
                    For Each nId In lstBP
                        ' Items without an address are added only if the user confirms.
                        If CheckEmail(nId) Then
                            Dim bpa As BusinessItem = tg.NewItem(Portal.ConfigurationInfo.BusinessObjectInfos(MailDistributionListEntryGUID), False)
                            bpa.Properties("MailDistributionListRelation_MailDistributionList_ID").Value = ID
                            bpa.Properties("MailDistributionListRelation_Related_Item_ID").Value = nId
                            bpa.SaveAndClose()
                        End If

                    Next
                End If
            Catch ex As Exception
                ' Any failure, including the missing-name cancellation, ends the loop; entries
                ' saved before it remain.
                MsgBox(ex.Message, "Prime", MessageBoxStyle.Information, MessageBoxButtonStyle.OKOnly, Nothing, "")
            Finally
                Application.EndHourglass()
            End Try

        End Sub


        ''' <summary>
        ''' Saves an unsaved list with the current user as owner and returns its ID; for a saved
        ''' list it just returns the ID.
        ''' </summary>
        Protected Overridable Function GetDistributionListId() As Long
            If ID = 0 Then
                If String.IsNullOrEmpty(CStr(Properties("MailDistributionList_Name").Value)) Then
                    ' The "[{Caption}]" placeholder in the DataMissing text is replaced by the
                    ' caption of the name field.
                    Throw New BW2CancelledException(Replace(GetCaptionByKey("DataMissing"), "[{Caption}]",
                        GetCaptionByKey("MailDistributionList_Name")), Nothing)
                End If
                Properties("MailDistributionList_Personnel_ID").Value = Portal.User.ID
                Save()
            End If
            Return ID
        End Function

        Public Function CheckEmail(id As Long) As Boolean
            ' Returns True when the item has an address. Otherwise it asks the user, naming the
            ' item, and returns True only on Yes.
            If String.IsNullOrEmpty(Nortavex.ContainerFactory.GetItem(Of Nortavex.Business.Common.IEmailAddressService)(Nothing).GetItemEmailAddress(id)) Then
                If MsgBox(Replace(GetCaptionByKey("MailDistributionListEntryEmailMissed"), "[{Caption}]",
                           Portal.Cache.GetItemTextMedium(id)), "EmailMissed", OblaTec.BW2Browser.Forms.MessageBoxStyle.Question, MessageBoxButtonStyle.YesNo, Nothing, "") = MessageBoxButton.Yes Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return True
        End Function

    End Class
End Namespace
