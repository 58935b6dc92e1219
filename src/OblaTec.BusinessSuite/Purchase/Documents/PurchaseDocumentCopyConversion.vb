' Copies one purchase document into a new one of a target type. Along the way it detaches the copy
' from the source offer, order, delivery note and quotation lines, and optionally switches the
' account, project and price recalculation. The links are cleared twice: on each line object when
' it is created, and with an SQL update queued into the import script for all lines of the target.
' After creation, the copy handler numbers the new document and makes it editable. It also strips
' delete data and, when a different account is given, resets the account's contact and addresses.
Imports System.Text

Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects

Namespace Purchase.Documents

    Public Class PurchaseDocumentCopyConversion
        Inherits PurchaseDocumentConversion

        ''' <summary>
        ''' Target account; 0 keeps the source account.
        ''' </summary>
        Protected AccountId As Long
        Protected ProjectId As Long
        Protected SetProjectIdValue As Boolean  ' Value is set only if this is true

        ''' <summary>
        ''' When True, explicit prices are not preserved, so PreserveExplicitPrices returns False.
        ''' </summary>
        Protected RecalculateExplicitPrices As Boolean

        Public Sub New(Application As BW2Browser.Application, Portal As BW2Browser.Portal, aSourceDocumentBoGuid As String, aTargetDocumentBoGuid As String, anAccountId As Long, recalculatePrices As Boolean)
            MyBase.New(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)
            AccountId = anAccountId
            ProjectId = 0

            RecalculateExplicitPrices = recalculatePrices

            ' Without a project argument the lines and document keep their copied project.
            SetProjectIdValue = False
        End Sub

        Public Sub New(Application As BW2Browser.Application, Portal As BW2Browser.Portal, aSourceDocumentBoGuid As String, aTargetDocumentBoGuid As String, anAccountId As Long, aProjectId As Long, recalculatePrices As Boolean)
            MyBase.New(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)
            AccountId = anAccountId
            ProjectId = aProjectId
            RecalculateExplicitPrices = recalculatePrices

            ' With a project argument the project is always written, even when it is 0.
            SetProjectIdValue = True
        End Sub

        Protected Overrides Sub AddDefaultHandlers()
            ' The target handler is added before the copy handler; RemoveDefaultHandlers removes
            ' them in reverse order.
            AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetAll
            AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_Copy
        End Sub

        Protected Overrides Sub RemoveDefaultHandlers()
            RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_Copy
            RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetAll
        End Sub


        Protected Overrides ReadOnly Property PreserveExplicitPrices() As Boolean
            Get
                Return Not RecalculateExplicitPrices
            End Get
        End Property

        ''' <summary>
        ''' The four line fields that point back to source document lines; a new array is returned
        ''' on each call.
        ''' </summary>
        Private ReadOnly Property SourcePropertyNames() As String()
            Get
                Return New String() {
                    "PurchaseDocumentItem_SourceOffer_PurchaseDocumentItem_ID",
                    "PurchaseDocumentItem_SourceOrder_PurchaseDocumentItem_ID",
                    "PurchaseDocumentItem_SourceDeliveryNote_PurchaseDocumentItem_ID",
                    "PurchaseDocumentItem_SourceRequestForQuotation_PurchaseDocumentItem_ID"
                }
            End Get
        End Property

        Protected Overrides Sub OnItemCreated(tbi As BusinessSuite.SalesPurchaseBase.Documents.DocumentBase, sbi As BusinessSuite.SalesPurchaseBase.Documents.DocumentBase, sourceLine As BusinessObjects.BusinessItem, targetLine As BusinessObjects.BusinessItem)

            For Each p As String In SourcePropertyNames
                ' A copied line keeps no links to the lines it came from.
                targetLine.Properties(p).Value = Nothing
            Next

            If SetProjectIdValue Then
                targetLine.Properties("PurchaseDocumentItem_Project_ID").Value = ProjectId
            End If

            MyBase.OnItemCreated(tbi, sbi, sourceLine, targetLine)
        End Sub

        Protected Overrides Sub OnAfterDocumentItemImport(tbi As BusinessObjects.BusinessItem, sbi As BusinessObjects.BusinessItem, iti As Portal.ItemTranslatorInfo, dbs As Database.DBScript)
            MyBase.OnAfterDocumentItemImport(tbi, sbi, iti, dbs)

            ' Builds one UPDATE that sets every source link column to NULL. The trailing comma
            ' after the last column is overwritten with a space before WHERE is appended.
            Dim builder As New StringBuilder("UPDATE terpPurchaseDocumentsItems SET ")
            For Each propertyName As String In SourcePropertyNames
                builder.Append(propertyName).Append(" = NULL,")
            Next
            builder(builder.Length - 1) = " "c
            ' The target document is addressed through a resolver string for its GUID, so the
            ' statement works inside the script before the new document has an ID.
            builder.Append("WHERE PurchaseDocumentItem_PurchaseDocument_ID = ").Append(ResolveID.GetResolverString(dbs, tbi.GUID))
            dbs.AddSQL(builder.ToString())
        End Sub


        Public Sub AfterDocumentCopy_Copy(tbi As SalesPurchaseBase.Documents.DocumentBase, sbi As SalesPurchaseBase.Documents.DocumentBase)
            ' The copy gets its own number and is editable regardless of the source's state.
            tbi.SetAutoNumber()
            tbi.ReadOnly = False

            'New documents are editing and active (not deleted or anything, should not be possible to delete a new document where set to inactive he will only have deleted it and closed it)
            tbi.Properties("PurchaseDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing

            'New documents do not contain any delete information (in case user copies a deleted document, the delete information should not be copied to the new document)
            tbi.Properties("PurchaseDocument_Delete_User_ID").ManagedValue = Nothing
            tbi.Properties("PurchaseDocument_DeleteReason").ManagedValue = Nothing
            tbi.Properties("PurchaseDocument_DateDelete").ManagedValue = Nothing
            tbi.Properties("PurchaseDocument_Delete_FinancialTransfer_ID").ManagedValue = Nothing

            ' The account changes only when one is given and differs from the source's account.
            If Me.AccountId <> 0 AndAlso Me.AccountId <> CType(sbi.Properties("PurchaseDocument_Account_ID").Value, Long) Then
                tbi.Properties("PurchaseDocument_Account_ID").ManagedValue = Me.AccountId
                tbi.Properties("PurchaseDocument_AccountContact_ID").ManagedValue = Nothing
                ' The old contact and copy-to data belong to the previous account, so they are
                ' cleared, and the mailing address is looked up for the new account at the
                ' document's company site.
                tbi.Properties("PurchaseDocument_AddressDocumentTo").ManagedValue = tbi.GetMailingAddress(Me.AccountId, 0, tbi.CompanySiteId)
                tbi.Properties("PurchaseDocument_AddressDocumentCopyTo").ManagedValue = Nothing
                tbi.Properties("PurchaseDocument_AddressDocumentCopyTo_Account_ID").ManagedValue = Nothing

                Dim AddressTable As BW2Browser.Tools.Table = Me.portal.GetTable("SELECT Account_Purchase_Invoice_Account_ID, Account_Purchase_Delivery_Account_ID FROM terpAccounts WHERE Account_ID=" & Me.AccountId)
                ' The invoice and delivery note accounts come from the account's purchase
                ' settings; if the account row is missing, both are cleared.
                If (AddressTable.RowCount > 0) Then
                    tbi.Properties("PurchaseDocument_AddressInvoiceTo_Account_ID").ManagedValue = CType(AddressTable.GetValue(0, "Account_Purchase_Invoice_Account_ID"), Long)
                    tbi.Properties("PurchaseDocument_AddressDeliveryNoteTo_Account_ID").ManagedValue = CType(AddressTable.GetValue(0, "Account_Purchase_Delivery_Account_ID"), Long)
                Else
                    tbi.Properties("PurchaseDocument_AddressInvoiceTo_Account_ID").ManagedValue = Nothing
                    tbi.Properties("PurchaseDocument_AddressDeliveryNoteTo_Account_ID").ManagedValue = Nothing
                End If
            End If

            If Me.SetProjectIdValue Then
                tbi.Properties("PurchaseDocument_Project_ID").ManagedValue = Me.ProjectId
            End If
        End Sub


    End Class

End Namespace
