' Creates a support-request delivery note from a support request. It chooses the company site and
' warehouse through ordered fallbacks. Both public creation paths go through
' CreateDeliveryNoteInner. That method leases a module license, refuses if the request already has
' a note, validates the request with the account made mandatory, resolves the site and then the
' warehouse, and copies case fields onto a new item. CreateDeliveryNoteInteractive saves the note
' in its own transaction and links it to the case with SQL. CreateDeliveryNoteToDbScript adds the
' note to the caller's script and sets the link only on the in-memory request.
' AssertDeliveryNoteStateIsCompatible checks separately whether an existing note may still be
' changed.
Imports System
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BusinessSuite.Sales.Documents
Imports Nortavex.Business.Projections

Namespace Cases
    
    ''' <summary>
    ''' Manages delivery note creation and validation 
    ''' for news and updates regarding a support request.
    ''' </summary>
    Public Class SupportRequestDeliveryNoteHelper
        
        Private portal As OblaTec.BW2Browser.Portal
        
        Private supportRequestBi As SupportRequest
        
        Public Sub New(ByVal portal As OblaTec.BW2Browser.Portal, ByVal supportRequestBi As SupportRequest)
            MyBase.New
            Me.portal = portal
            Me.supportRequestBi = supportRequestBi
        End Sub
        
        ''' <summary>
        ''' Validates the ability to create a delivery note.
        ''' </summary>
        ''' <param name="interactive">Determines whether to inform the user on errors.</param>
        Public Sub AssertSupportRequestStateIsCompatible(ByVal interactive As Boolean)
            ' The account is made mandatory before the completeness check, so a request without an
            ' account fails here. The flag stays set on the item afterwards.
            supportRequestBi.Properties("Case_Account_ID").RequiresValue = true
            Try 
                supportRequestBi.CheckDataComplete
            Catch ex As OblaTec.BW2Browser.BusinessObjects.BW2DataException
                If interactive Then
                    ' Both branches rethrow, so the caller always stops. The interactive branch
                    ' first lets the request report the error to the user.
                    supportRequestBi.HandleDataException(ex, false)
                    Throw
                Else
                    Throw
                End If
            End Try
        End Sub
        
        ''' <summary>
        ''' Return a units which the delivery note 
        ''' will be created for.
        ''' </summary>
        Public Function GetCompanySiteForDeliveryNote(ByVal interactive As Boolean) As CompanySite
            ' Fallback order: runtime overrides (used only when both are set), the project's site,
            ' the company selector's current site, the user's personnel site, the single active
            ' site, then a browse dialog when interactive. Otherwise the result is
            ' CompanySite.Empty.
            If Not supportRequestBi.Properties("Runtime_DeliveryNote_Company_ID").IsEmpty AndAlso Not supportRequestBi.Properties("Runtime_DeliveryNote_CompanySite_ID").IsEmpty Then
                Return New CompanySite(supportRequestBi.Properties("Runtime_DeliveryNote_Company_ID").ValueAsInt64, supportRequestBi.Properties("Runtime_DeliveryNote_CompanySite_ID").ValueAsInt64)
            End If

            Dim projectId = supportRequestBi.Properties("Case_Project_ID").ValueAsInt64
            If projectId <> 0 Then
                Dim projecttable = portal.GetTable($"SELECT Project_Company_ID, Project_CompanySite_ID
FROM terpProjects WHERE Project_ID = {projectId}")
                Dim unitId = projecttable.GetValueAsInt64(0, "Project_CompanySite_ID")
                ' A Long in an If is true when it is nonzero, so a project without a site falls
                ' through to the next source.
                If unitId Then
                    Return New CompanySite(projecttable.GetValueAsInt64(0, "Project_Company_ID"), unitId)
                End If
            End If

            If KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.Enabled Then
                Dim currentCompanyUnit = KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.CurrentUserCompanySite
                If currentCompanyUnit <> 0 Then
                    Return New CompanySite(KnowledgeDesktopUtils.CurrentCompanySelectorCache.Instance.CurrentUserCompany, currentCompanyUnit)
                End If
            End If

            Dim unit = CLng(portal.User.GetPropertyValue("Personnel_CompanySite_ID"))
            ' As above, a zero personnel site skips to the next fallback.
            If unit Then
                Return New CompanySite(CLng(portal.User.GetPropertyValue("Personnel_Company_ID")), unit)
            End If

            Dim userUnits = portal.GetTable("SELECT CompanySite_ID, Company_ID
FROM terpCompaniesSites 
JOIN terpCompanies ON CompanySite_Company_ID = Company_ID
WHERE CompanySite_Active = 1 AND Company_Active = 1")
            ' This applies only when exactly one active site of an active company exists. With two
            ' or more sites it falls through to the browse dialog or to Empty.
            If userUnits IsNot Nothing AndAlso userUnits.RowCount = 1 Then
                Return New CompanySite(userUnits.GetValueAsInt64(0, "Company_ID"), userUnits.GetValueAsInt64(0, "CompanySite_ID"))
            End If

            If interactive Then
                Dim personnelId = portal.User.ID
                ' The browse list is limited by the CompanySite template with ROLE=Sales, and
                ' further to sites whose company is active.
                Dim where = "([{SQLTemplate.CompanySite.WhereAllowROLE(ROLE=Sales)}]) AND EXISTS (SELECT 1 FROM terpCompanies WHERE Company_Active = 1 AND Company_ID = CompanySite_Company_ID)"
                Dim compantSiteId = supportRequestBi.Browse(Nortavex.Business.Constants.Organization.Objects.CompanySite.Guid, 0, where, "", Nothing)
                ' A zero result from Browse is treated as no selection and gives Empty.
                If compantSiteId Then
                    ' The site's company ID is read through the cache using the site's
                    ' CompanySite_Company_ID column.
                    Return New CompanySite(portal.Cache.GetItemID(compantSiteId, "[{CompanySite_Company_ID}]"), compantSiteId)
                End If

                Return CompanySite.Empty
            End If

            Return CompanySite.Empty
        End Function
        
        ''' <summary>
        ''' Fallback order: the runtime warehouse override, then the user's default warehouse at the
        ''' site if there is exactly one, then the site's only warehouse. If the result is still
        ''' ambiguous or missing, it returns 0.
        ''' </summary>
        Private Function GetWarehouseForDeliveryNote(ByVal companySiteId As Long, ByVal userId As Long, ByVal interactive As Boolean) As Long
            Dim warehouse As Long = 0

            If CLng(supportRequestBi.Properties("Runtime_DeliveryNote_Warehouse_ID").Value) <> 0 Then
                warehouse = CLng(supportRequestBi.Properties("Runtime_DeliveryNote_Warehouse_ID").Value)
            Else
                ' The numeric IDs are concatenated straight into the SQL text.
                Dim table = portal.GetTable("SELECT PersonnelDefaultWarehouse_Warehouse_ID FROM terpPersonnelsDefaultWarehouses INNER JOIN terpWarehouses ON Warehouse_ID = PersonnelDefaultWarehouse_Warehouse_ID WHERE PersonnelDefaultWarehouse_Personnel_ID = " & userId & " AND Warehouse_CompanySite_ID=" & companySiteId)
                If table.RowCount = 1 Then
                    warehouse = CLng(table.GetValue("PersonnelDefaultWarehouse_Warehouse_ID"))
                End If
            End If

            If warehouse = 0 Then
                Dim table = portal.GetTable("SELECT Warehouse_ID FROM terpWarehouses WHERE Warehouse_CompanySite_ID=" & companySiteId)
                If table.RowCount = 1 Then
                    warehouse = CLng(table.GetValue("Warehouse_ID"))
                End If
            End If

            Return warehouse
        End Function
        
        Private Function CreateDeliveryNoteInner(ByVal interactive As Boolean) As BW2Browser.BusinessObjects.BusinessItem
            AssertLicenseModuleIsAvailable
            If Not supportRequestBi.Properties("Case_DeliveryNote_SalesDocument_ID").IsEmpty Then
                Throw New InvalidOperationException("Support request already has a delivery note")
            End If

            ' A failure here leaves no note created. The license lease above has already been
            ' taken.
            AssertSupportRequestStateIsCompatible(interactive)
            Dim actorId As Long = supportRequestBi.Properties("Case_Personnel_ID").ValueAsInt64

            Dim deliveryNoteCompanySite As CompanySite = GetCompanySiteForDeliveryNote(interactive)
            ' The warehouse is looked up before the empty-site check, so that lookup runs even
            ' when no site was found.
            Dim deliveryNoteWarehouse As Long = GetWarehouseForDeliveryNote(deliveryNoteCompanySite.CompanySiteId, actorId, interactive)
            If deliveryNoteCompanySite.IsEmpty Then
                Throw New Nortavex.LocalizableException("NoCompanySite", "Failed to determine company site for the support request")
            End If

            Dim deliveryNoteBi = supportRequestBi.CreateItem(Nortavex.Business.Constants.Sales.Objects.SupportRequestDeliveryNote.Guid, False)
            deliveryNoteBi.Properties("SalesDocument_Company_ID").ManagedValue = deliveryNoteCompanySite.CompanyId
            deliveryNoteBi.Properties("SalesDocument_CompanySite_ID").ManagedValue = deliveryNoteCompanySite.CompanySiteId
            deliveryNoteBi.Properties("SalesDocument_Warehouse_ID").ManagedValue = deliveryNoteWarehouse
            deliveryNoteBi.Properties("SalesDocument_Account_ID").ManagedValue = supportRequestBi.Properties("Case_Account_ID").Value
            deliveryNoteBi.Properties("SalesDocument_AccountContact_ID").ManagedValue = supportRequestBi.Properties("Case_AccountContact_ID").Value
            deliveryNoteBi.Properties("SalesDocument_Project_ID").ManagedValue = supportRequestBi.Properties("Case_Project_ID").Value
            deliveryNoteBi.Properties("SalesDocument_Subject").ManagedValue = supportRequestBi.Properties("Case_Subject").Value
            deliveryNoteBi.Properties("SalesDocument_MaintenanceObject_ID").ManagedValue = supportRequestBi.Properties("Case_MaintenanceObject_ID").Value

            ' Controlling personnel is copied only when the runtime override is set. Otherwise the
            ' note keeps whatever value it was created with.
            If Not supportRequestBi.Properties("Runtime_DeliveryNote_Controlling_Personnel_ID").IsEmpty Then
                deliveryNoteBi.Properties("SalesDocument_Controlling_Personnel_ID").Value = supportRequestBi.Properties("Runtime_DeliveryNote_Controlling_Personnel_ID").ValueAsInt64
            End If

            Return deliveryNoteBi
        End Function
        
        Private Sub AssertLicenseModuleIsAvailable()
            Try 
                ' A LicenseException is turned into a localizable message that names the module
                ' through its placeholder 0.
                OblaTec.BW2Browser.ClientLicenseChecker.Instance.LeaseObject(Nortavex.Business.Constants.Sales.Objects.SupportRequestDeliveryNote.Id)
            Catch ex As OblaTec.BW2Browser.LicenseException
                Dim newEx As Nortavex.LocalizableException = New Nortavex.LocalizableException("ModuleLicenseLeaseFailed", "All available licenses for the module [{0}] are already being used by other users")
                newEx.LocalizableMessage.SetString("0", ex.GetModuleName(portal))
                Throw newEx
            End Try
        End Sub
        
        Public Function CreateDeliveryNoteInteractive() As String
            Dim deliveryNote = CreateDeliveryNoteInner(true)
            Dim newDeliveryNoteGuid As String = deliveryNote.GUID

            Using dbs As DBScript = portal.CreateDBScript
                dbs.AddBeginTransaction
                dbs.AddCommitAllTransactionsOnExecute
                ' The note is saved into the script before the UPDATE. ResolveID can then turn the
                ' note's GUID into its new ID when the script runs in the same transaction.
                deliveryNote.SaveAndCloseToDBScript(dbs, false)
                dbs.AddSQL("UPDATE terpCases SET Case_DeliveryNote_SalesDocument_ID=" & OblaTec.BW2Browser.BusinessObjects.ResolveID.GetResolverString(dbs, deliveryNote.GUID) & " WHERE Case_ID=" & supportRequestBi.ID)
                ' The request gets a write mutation and an update server event for its ID, because
                ' its row is changed by raw SQL instead of by saving the item.
                dbs.AddWriteMutation(supportRequestBi.ID.ToString, supportRequestBi.BusinessObject.ID)
                portal.PostServerEvent(dbs, OblaTec.BW2Global.ServerEventEnum.UpdateEvent, supportRequestBi.ID, supportRequestBi.BusinessObject.ID, portal.User.ID, Long.MaxValue, "", "")
                dbs.Execute
            End Using

            Return deliveryNote.GUID
        End Function

        Public Function CreateDeliveryNoteToDbScript(ByVal dbs As DBScript) As DeliveryNote
            ' The non-interactive path shows no error dialogs and skips the site browse dialog.
            ' The cast fails if the created item is not a DeliveryNote.
            Dim deliveryNote = CType(CreateDeliveryNoteInner(false), DeliveryNote)
            Dim newDeliveryNoteGuid As String = deliveryNote.GUID
            deliveryNote.SaveToDBScript(dbs, false)
            ' Only the in-memory request is linked here. The link reaches the database only if the
            ' caller also saves the request into the same script.
            supportRequestBi.Properties("Case_DeliveryNote_SalesDocument_ID").Value = New ResolveID(deliveryNote.UniqueId)
            Return deliveryNote
        End Function
        
        Public Sub AssertDeliveryNoteStateIsCompatible(ByVal deliveryNote As DeliveryNote)
            ' Throws with the given message codes if the note cannot be reopened. After that, a
            ' note with packed lines is also rejected.
            deliveryNote.AssertIsAllowedToReopen("SupportRequestInvoiced", "SupportRequestItemsAlreadyShipped", true)

            If deliveryNote.HasPackedLines Then
                Throw New Nortavex.LocalizableException("SupportRequestItemsAlreadyShipped", "The item lines in this service order have been packaged already.")
            End If
        End Sub
    End Class
End Namespace
