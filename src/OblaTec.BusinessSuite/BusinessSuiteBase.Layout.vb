' On each layout pass, the item refreshes the host caption and applies default descending sort
' orders to every tree grid on the form. It also prepares document grids with extra required
' fields and an optional hidden thumbnail control, adds follow and unfollow menu entries for
' subscribable objects, and locks or unlocks the Prize02 to Prize05 properties based on the
' _SynchronizePrizes flag. HandleDocumentGridOnLayout calls CreateThumbnailsControl, which stores
' its control in the shared m_icThumbnails field so it is built at most once per item. The grid,
' caption and menu work needs a Host, but the prize synchronization and CheckVocabularyFields run
' on every pass.
#Region " Imports "
Imports Nortavex
Imports Nortavex.Business
Imports Nortavex.Business.BusinessConnector
Imports Nortavex.Business.Common.Payments
Imports Nortavex.Business.Constants
Imports Nortavex.Business.Constants.DocumentManagement
Imports Nortavex.Business.Legal
Imports Nortavex.Business.Common.ItemFollowing
Imports Nortavex.Business.DocumentArchiving.DocumentArchivingServiceBuilder
Imports Nortavex.Business.Workflows
Imports Nortavex.Common.Messaging
Imports Nortavex.Connectivity.EBilling
Imports Nortavex.Connectivity.Google
Imports Nortavex.Controls
Imports Nortavex.Controls.SettingsControl
Imports Nortavex.DocumentServer
Imports Nortavex.Shared
Imports Nortavex.Workflows
Imports OblaTec.BW2Browser
#End Region

Partial Public Class BusinessSuiteBase
    Inherits OblaTec.BW2Browser.BusinessObjects.BusinessItem

    ''' <summary>
    ''' Handle Postal change event.
    ''' </summary>
    Protected Overridable Sub OnPostalCodeChanged(sender As OblaTec.BW2Browser.BusinessObjects.BusinessProperty, postalCodeId As Long, countryId As Long, city As String, languageId As Long)
    End Sub

#Region " On Layout "

    ''' <summary>
    ''' Handle Layout event.
    ''' </summary>
    Protected Overrides Sub OnLayout()
        ' Base layout runs first, so the controls and menus used below already exist when this
        ' override works on them.
        MyBase.OnLayout()

        ' Without a Host, all caption, grid, message-history and menu work is skipped, but the
        ' prize synchronization and vocabulary check further down still run.
        If Host IsNot Nothing Then
            'Host can be Nothing. This happens while closing patience window.
            Host.CurrentCaption = GetCurrentCaption()

            ' Only TreeGrid controls are handled; any other control type returned by the host is
            ' ignored.
            For Each C As OblaTec.BW2Browser.Forms.Control In Host.GetControls
                If TypeOf C Is OblaTec.BW2Browser.Controls.TreeGrid Then
                    Dim TG As OblaTec.BW2Browser.Controls.TreeGrid = C

                    Try
                        If TG IsNot Nothing Then
                            ' A grid with an empty IDColumn keeps whatever SQLDefaultOrderBy it
                            ' already had.
                            If TG.IDColumn <> "" Then
                                ' The known ID columns sort newest first by their date, with the
                                ' ID as a tie-breaker for equal dates. For example, "Case_ID"
                                ' gives "Case_ReportedDate DESC, Case_ID DESC", while an unlisted
                                ' column such as "Contact_ID" falls to Case Else and becomes
                                ' "Contact_ID DESC".
                                Select Case TG.IDColumn
                                    Case "Activity_ID"
                                        TG.SQLDefaultOrderBy = "Activity_DateStart DESC, Activity_ID DESC"
                                    Case "Case_ID"
                                        TG.SQLDefaultOrderBy = "Case_ReportedDate DESC, Case_ID DESC"
                                    Case "Service_ID"
                                        TG.SQLDefaultOrderBy = "Service_DateStart DESC, Service_ID DESC"
                                    Case "SalesDocument_ID"
                                        TG.SQLDefaultOrderBy = "SalesDocument_Date DESC, SalesDocument_ID DESC"
                                    Case "PurchaseDocument_ID"
                                        TG.SQLDefaultOrderBy = "PurchaseDocument_Date DESC, PurchaseDocument_ID DESC"
                                    Case Else
                                        TG.SQLDefaultOrderBy = TG.IDColumn & " DESC"
                                End Select
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure while setting the sort order is only logged. The loop
                        ' continues, and the document check below still runs for this grid because
                        ' it sits outside the Try.
                        Portal.Trace.Log(ex, Me)
                    End Try

                    If TG.IsGridShowingDocuments Then
                        HandleDocumentGridOnLayout(TG)
                    End If
                End If
            Next

            ' Indien MessageHistoryTable niet op form, dan defensief die aanmaken
            If Me.BusinessObject.Type = OblaTec.BW2Browser.Infos.BusinessObjectInfo.ObjectType.Message Then
                ' Passing Nothing lets AddMessageHistoryEntries work without a specific source.
                AddMessageHistoryEntries(Nothing)
            End If

            ' Subscription support is decided per business object ID. The KeyExists checks keep
            ' repeated layout passes from adding the same menu entries twice.
            If ContainerFactory.GetItem(Of IItemSubscriptionBuilderProvider)(Nothing).BusinessObjectSupported(BusinessObject.ID) Then
                If Not Menus.KeyExists(UnfollowActionKey) Then
                    Menus.Add(UnfollowActionKey, "Unsubscribe", "GenUnfollow", "")
                End If
                If Not Menus.KeyExists(FollowActionKey) Then
                    Menus.Add(FollowActionKey, "CommentFollow", "GenFollow", "")
                End If
                ' An ID of 0 has no stored item whose subscription state could be looked up, so
                ' the menu items keep their default state.
                If ID <> 0 Then
                    Dim Cache = ContainerFactory.GetItem(Of IItemStatusSubscriptionCache)(Nothing)
                    UpdateItemStatusUpdateSubscriptionMenuItems(Cache.IsItemSubscribed(ID))
                End If
            End If
        End If

        ' The source and target property names are derived by text replacement on the sync
        ' property's name. For example, a property named "Item_SynchronizePrizes" leads to
        ' "Item_SalesPrize01" as the source and "Item_SalesPrize02" to "Item_SalesPrize05" as the
        ' targets, then the same again for Purchase.
        Dim PrizeSourceNames = {"Sales", "Purchase"}
        Dim SynchronizePrizesPropery = FindProperty("_SynchronizePrizes")
        Dim PrizePropery As OblaTec.BW2Browser.BusinessObjects.BusinessProperty
        Dim DestinationPrizesPropery As OblaTec.BW2Browser.BusinessObjects.BusinessProperty

        ' Hook up or release prize properties synchronization
        If SynchronizePrizesPropery IsNot Nothing Then
            For Each pn In PrizeSourceNames
                ' If the Prize01 property for a source name does not exist, that source name is
                ' skipped entirely and its targets are left untouched.
                PrizePropery = FindProperty(Replace(SynchronizePrizesPropery.Name, "SynchronizePrizes", pn & "Prize01"))
                If PrizePropery IsNot Nothing Then
                    ' When the flag is True, each target that is still editable receives the
                    ' Prize01 value and is locked. A target that is already read-only, including
                    ' one locked on an earlier pass, is neither written nor refreshed here.
                    If CType(SynchronizePrizesPropery.Value, Boolean) Then
                        DestinationPrizesPropery = FindProperty(Replace(SynchronizePrizesPropery.Name, "SynchronizePrizes", pn & "Prize02"))
                        If DestinationPrizesPropery IsNot Nothing AndAlso Not DestinationPrizesPropery.ReadOnly Then
                            DestinationPrizesPropery.Value = PrizePropery.Value
                            DestinationPrizesPropery.ReadOnly = True
                        End If
                        DestinationPrizesPropery = FindProperty(Replace(SynchronizePrizesPropery.Name, "SynchronizePrizes", pn & "Prize03"))
                        If DestinationPrizesPropery IsNot Nothing AndAlso Not DestinationPrizesPropery.ReadOnly Then
                            DestinationPrizesPropery.Value = PrizePropery.Value
                            DestinationPrizesPropery.ReadOnly = True
                        End If
                        DestinationPrizesPropery = FindProperty(Replace(SynchronizePrizesPropery.Name, "SynchronizePrizes", pn & "Prize04"))
                        If DestinationPrizesPropery IsNot Nothing AndAlso Not DestinationPrizesPropery.ReadOnly Then
                            DestinationPrizesPropery.Value = PrizePropery.Value
                            DestinationPrizesPropery.ReadOnly = True
                        End If
                        DestinationPrizesPropery = FindProperty(Replace(SynchronizePrizesPropery.Name, "SynchronizePrizes", pn & "Prize05"))
                        If DestinationPrizesPropery IsNot Nothing AndAlso Not DestinationPrizesPropery.ReadOnly Then
                            DestinationPrizesPropery.Value = PrizePropery.Value
                            DestinationPrizesPropery.ReadOnly = True
                        End If
                    Else
                        ' When the flag is False, the targets are only unlocked; the values they
                        ' currently hold are kept.
                        DestinationPrizesPropery = FindProperty(Replace(SynchronizePrizesPropery.Name, "SynchronizePrizes", pn & "Prize02"))
                        If DestinationPrizesPropery IsNot Nothing Then
                            DestinationPrizesPropery.ReadOnly = False
                        End If
                        DestinationPrizesPropery = FindProperty(Replace(SynchronizePrizesPropery.Name, "SynchronizePrizes", pn & "Prize03"))
                        If DestinationPrizesPropery IsNot Nothing Then
                            DestinationPrizesPropery.ReadOnly = False
                        End If
                        DestinationPrizesPropery = FindProperty(Replace(SynchronizePrizesPropery.Name, "SynchronizePrizes", pn & "Prize04"))
                        If DestinationPrizesPropery IsNot Nothing Then
                            DestinationPrizesPropery.ReadOnly = False
                        End If
                        DestinationPrizesPropery = FindProperty(Replace(SynchronizePrizesPropery.Name, "SynchronizePrizes", pn & "Prize05"))
                        If DestinationPrizesPropery IsNot Nothing Then
                            DestinationPrizesPropery.ReadOnly = False
                        End If
                    End If
                End If
            Next
        End If

        ' Runs on every layout pass, whether or not a Host is present.
        CheckVocabularyFields()
    End Sub

    Public Function GetCurrentDisplayCaption() As String
        ' Returns the same caption that OnLayout assigns to Host.CurrentCaption.
        Return GetCurrentCaption()
    End Function

    Public Overridable Function CreateBusinessItemLink() As OblaTec.BW2Browser.Tools.BusinessItemLink
        ' The link pairs the item's UniqueId with its current display caption.
        Return New OblaTec.BW2Browser.Tools.BusinessItemLink(UniqueId, GetCurrentDisplayCaption())
    End Function

    Protected Function IsGridShowingDocumentsLinks(sender As OblaTec.BW2Browser.Controls.TreeGrid) As Boolean
        Return sender.IsGridShowingDocumentsLinks()
    End Function

    ''' <summary>
    ''' Handle DocumentGrid.
    ''' </summary>
    Protected Sub HandleDocumentGridOnLayout(ByVal TG As OblaTec.BW2Browser.Controls.TreeGrid)
        'Workaround for Multidocument handling using DocumentGrid.xml
        'Required fields needed for filtering (SQLWhere) are not accessary be loaded by grid itself.
        If Not Properties.Exists("Runtime_Option_Archive") AndAlso
           GetDocumentAttachMode = DocumentAttachMode.CopyAttachedDocument Then
            ' These fields are only added when the item has no Runtime_Option_Archive property and
            ' documents are attached by copying, so the grid's filter can reference them even if
            ' it would not load them by itself.
            TG.RequiredFieldNames.Add("Document_IsAttachment")
            TG.RequiredFieldNames.Add("Document_RecycleBin")
            TG.RequiredFieldNames.Add("Document_Personnel_ID")
        End If
        ' The link fields are required whether DocumentLink_ID is shown as a visible or a hidden
        ' column.
        If TG.Columns.Exists("DocumentLink_ID") OrElse TG.Columns.ExistsHiddenColumn("DocumentLink_ID") Then
            'First add the required propeties to the RequiredFieldNames
            TG.RequiredFieldNames.Add("DocumentLink_BOID")
            TG.RequiredFieldNames.Add("Document_IsAttachment")
            TG.RequiredFieldNames.Add("Document_RecycleBin")
        End If

        ' Added for every document grid, regardless of the attach mode or link column.
        TG.RequiredFieldNames.Add("Document_ThumbnailHash")

        CreateThumbnailsControl(TG)
    End Sub

    Private Sub CreateThumbnailsControl(TG As OblaTec.BW2Browser.Controls.TreeGrid)
        ' The control is created only while the thumbnail view mode is enabled in the registry and
        ' none exists yet. A later layout pass therefore reuses the control already stored in the
        ' field.
        If Registry.DocumentViewModeThumbnailActive.Value AndAlso m_icThumbnails Is Nothing Then
            Try
                m_icThumbnails = Application.Controls.CreateInstance("ImageControl", TG)
                m_icThumbnails.Visible = False
                m_icThumbnails.Name = "ImageControlThumbnails"

                'Assign a list of thumbnails retrieving the same data as the masterList
                m_icThumbnails.SQLSelect = TG.GetCurrentSQLStatement()
                ' The control takes the grid's current SELECT statement but filters with "0=1", so
                ' it starts with no rows.
                m_icThumbnails.SQLWhere = "0=1"
                m_icThumbnails.IDColumn = TG.IDColumn
                m_icThumbnails.BOIDColumn = TG.BOIDColumn
                ' Name and type columns are only mapped when the grid actually contains them;
                ' otherwise the control keeps its own defaults.
                If TG.Columns.Exists("Document_DisplayName") Then
                    m_icThumbnails.DocumentNameColumn = "Document_DisplayName"
                End If
                If TG.Columns.Exists("Document_Type") Then
                    m_icThumbnails.DocumentTypeColumn = "Document_Type"
                End If

                m_icThumbnails.DisplayMode = OblaTec.BW2Browser.Controls.ImageControl.DisplayModes.Thumbnails
                Dim d As New Dictionary(Of String, OblaTec.BW2Browser.Forms.Control)
                d.Add("Thumbnail", m_icThumbnails)
                ' Assigning a new dictionary replaces any external controls the grid had; the
                ' thumbnail control is registered under the key "Thumbnail".
                TG.ExternalControls = d
                Menus("DocumentViewModeDetails").Checked = True
            Catch ex As Exception
                ' If the failure happens after CreateInstance, m_icThumbnails is already set, so
                ' later passes do not try to build the control again.
                Portal.Trace.Log(ex, Me)
            End Try
        End If
    End Sub

#End Region

End Class
