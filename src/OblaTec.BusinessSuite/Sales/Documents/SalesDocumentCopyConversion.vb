' Copies a sales document into a new, editable one that no longer points back to its source lines.
' Those line links, the SourcePropertyNames columns, are cleared twice: on each created line
' object and by one UPDATE added to the import script. After creation, AfterDocumentCopy_Copy
' renumbers the document, resets statuses, dates and delete data, and can move it to another
' account and project. PreserveAllPrices is always False, and explicit prices are kept unless
' recalculatePrices is True.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BusinessSuite.SalesPurchaseBase
Imports System.Text
Imports OblaTec.BW2Global
Imports Nortavex.Business.Constants


Namespace Sales.Documents

    Public Class SalesDocumentCopyConversion
        Inherits SalesDocumentConversion
        Protected AccountId As Int64
        Protected ProjectId As Int64
        Protected SetProjectIdValue As Boolean
        Protected RecalculateExplicitPrices As Boolean

        ''' <summary>
        ''' Without a project, ProjectId stays 0 and SetProjectIdValue is False, so this class
        ''' leaves the project of lines and header untouched.
        ''' </summary>
        Public Sub New(ByVal Application As BW2Browser.Application, ByVal Portal As BW2Browser.Portal, ByVal aSourceDocumentBoGuid As String, ByVal aTargetDocumentBoGuid As String, ByVal anAccountId As Int64, ByVal recalculatePrices As Boolean)
            MyBase.New(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)

            AccountId = anAccountId
            ProjectId = 0
            RecalculateExplicitPrices = recalculatePrices
            SetProjectIdValue = False
        End Sub

        ''' <summary>
        ''' With a project, SetProjectIdValue is True, so even a projectId of 0 is written to every
        ''' line and to the header.
        ''' </summary>
        Public Sub New(ByVal Application As BW2Browser.Application, ByVal Portal As BW2Browser.Portal, ByVal aSourceDocumentBoGuid As String, ByVal aTargetDocumentBoGuid As String, ByVal anAccountId As Int64, projectId As Int64, ByVal recalculatePrices As Boolean)
            MyBase.New(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)

            AccountId = anAccountId
            Me.ProjectId = projectId
            RecalculateExplicitPrices = recalculatePrices
            SetProjectIdValue = True
        End Sub

        ''' <summary>
        ''' AfterDocumentCopy_TargetAll is added before AfterDocumentCopy_Copy, so the copy-specific
        ''' reset runs after it. RemoveDefaultHandlers removes both in reverse order.
        ''' </summary>
        Protected Overrides Sub AddDefaultHandlers()
            AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetAll
            AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_Copy
        End Sub

        Protected Overrides Sub RemoveDefaultHandlers()
            RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_Copy
            RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetAll
        End Sub

        Protected Overrides ReadOnly Property PreserveAllPrices() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True when the caller asked not to recalculate. Only explicit prices can then survive the
        ''' copy, since PreserveAllPrices is False.
        ''' </summary>
        Protected Overrides ReadOnly Property PreserveExplicitPrices() As Boolean
            Get
                Return Not RecalculateExplicitPrices
            End Get
        End Property

        ''' <summary>
        ''' Returns a new array on each read. The names serve both as line property names and as
        ''' column names in the UPDATE below, so they must match both.
        ''' </summary>
        Private ReadOnly Property SourcePropertyNames As String()
            Get
                Return New String() {"SalesDocumentItem_SourceOffer_SalesDocumentItem_ID", "SalesDocumentItem_SourceOrder_SalesDocumentItem_ID", "SalesDocumentItem_SourceDeliveryNote_SalesDocumentItem_ID", "SalesDocumentItem_SourceAbo_SalesDocumentItem_ID"}
            End Get
        End Property

        ''' <summary>
        ''' Clears the source links before the base handler sees the line. The project is set only
        ''' when the constructor with a project was used.
        ''' </summary>
        Protected Overrides Sub OnItemCreated(ByVal tbi As SalesPurchaseBase.Documents.DocumentBase, ByVal sbi As SalesPurchaseBase.Documents.DocumentBase, ByVal sourceLine As BW2Browser.BusinessObjects.BusinessItem, ByVal targetLine As BW2Browser.BusinessObjects.BusinessItem)
            For Each propertyName As String In SourcePropertyNames
                targetLine.Properties(propertyName).Value = Nothing
            Next
            If SetProjectIdValue Then
                targetLine.Properties("SalesDocumentItem_Project_ID").Value = ProjectId
            End If
            MyBase.OnItemCreated(tbi, sbi, sourceLine, targetLine)
        End Sub

        ''' <summary>
        ''' Builds one UPDATE for all lines of the target document: each name becomes "name =
        ''' NULL,", the last comma is overwritten with a space, and the WHERE follows. The document
        ''' ID is the resolver string for the target GUID within this script, not a literal ID.
        ''' </summary>
        Protected Overrides Sub OnAfterDocumentItemImport(ByVal tbi As BW2Browser.BusinessObjects.BusinessItem, ByVal sbi As BW2Browser.BusinessObjects.BusinessItem, ByVal iti As BW2Browser.Portal.ItemTranslatorInfo, ByVal dbs As BW2Browser.Database.DBScript)
            MyBase.OnAfterDocumentItemImport(tbi, sbi, iti, dbs)
            Dim query As New StringBuilder("UPDATE terpSalesDocumentsItems SET ")
            For Each propertyName As String In SourcePropertyNames
                query.Append(propertyName).Append(" = NULL,")
            Next
            query(query.Length - 1) = " "c
            query.Append("WHERE SalesDocumentItem_SalesDocument_ID = ").Append(ResolveID.GetResolverString(dbs, tbi.GUID))
            dbs.AddSQL(query.ToString())
        End Sub

        ''' <summary>
        ''' Status values already set on the copy are reset to fixed items, while empty ones stay
        ''' empty. Accept, summary and delete data are cleared, and both dates become today. The
        ''' document status depends on whether the business object belongs to one fixed group.
        ''' </summary>
        Public Sub AfterDocumentCopy_Copy(ByVal tbi As SalesPurchaseBase.Documents.DocumentBase, ByVal sbi As SalesPurchaseBase.Documents.DocumentBase)
            CType(tbi, DocumentBase).SetAutoNumber()
            tbi.ReadOnly = False

            'set Statuses
            tbi.Properties("SalesDocument_Edit_Status_Dimension_ID").ManagedValue = SalesPurchaseBase.DocumentEditStatus.ID.Editing
            If Not tbi.Properties("SalesDocument_Delivery_Status_Dimension_ID").IsEmpty Then
                tbi.Properties("SalesDocument_Delivery_Status_Dimension_ID").ManagedValue = portal.GetItemIDbyGUID("799030f5-6b49-45a5-8130-416cdac1eeb4")
            End If
            If Not tbi.Properties("SalesDocument_Invoice_Status_Dimension_ID").IsEmpty Then
                tbi.Properties("SalesDocument_Invoice_Status_Dimension_ID").ManagedValue = portal.GetItemIDbyGUID("3343cb18-f8c4-4b60-8efc-e27231faf264")
            End If
            If Not tbi.Properties("SalesDocument_PaymentStatus_Dimension_ID").IsEmpty Then
                tbi.Properties("SalesDocument_PaymentStatus_Dimension_ID").ManagedValue = portal.GetItemIDbyGUID("c3563254-1525-4867-b901-1aab24ed01ac")
            End If

            tbi.Properties("SalesDocument_AcceptStatus_Dimension_ID").ManagedValue = Nothing
            tbi.Properties("SalesDocument_AcceptStatusDate").ManagedValue = Nothing
            tbi.Properties("SalesDocument_Summary_Dimension_ID").ManagedValue = Nothing

            ' set Date to Today
            tbi.Properties("SalesDocument_Date").ManagedValue = DateTime.Today
            tbi.Properties("SalesDocument_TargetDeliveryDate").ManagedValue = DateTime.Today

            ' DeleteInfos Löschen
            tbi.Properties("SalesDocument_Delete_User_ID").ManagedValue = Nothing
            tbi.Properties("SalesDocument_DeleteReason").ManagedValue = Nothing
            tbi.Properties("SalesDocument_DateDelete").ManagedValue = Nothing
            tbi.Properties("SalesDocument_Delete_FinancialTransfer_ID").ManagedValue = Nothing

            ' check also "isIngroup" / logic === confirm only invoice
            If tbi.BusinessObject.IsInGroup("24cb361e-52d3-4d4b-a688-da148ea152b1") Then
                tbi.Properties("SalesDocument_Status_Dimension_ID").ManagedValue = Documents.DocumentBase.DocumentStatus.ID.InDebtor
            Else
                tbi.Properties("SalesDocument_Status_Dimension_ID").ManagedValue = Documents.DocumentBase.DocumentStatus.ID.InProcess
            End If
            tbi.Properties("SalesDocument_ReminderCount").ManagedValue = 0

            ' Only copy this information if a new Account is provided
            If AccountId <> 0 AndAlso AccountId <> CLng(sbi.Properties("SalesDocument_Account_ID").Value) Then
                tbi.Properties("SalesDocument_Account_ID").ManagedValue = AccountId
                tbi.Properties("SalesDocument_AccountContact_ID").ManagedValue = Nothing
                tbi.Properties("SalesDocument_AddressDocumentTo").ManagedValue = CType(tbi, DocumentBase).GetMailingAddress(AccountId, 0, tbi.CompanySiteId)

                tbi.Properties("SalesDocument_AddressDocumentCopyTo").ManagedValue = Nothing
                tbi.Properties("SalesDocument_AddressDocumentCopyTo_Account_ID").ManagedValue = Nothing

                Dim table As Tools.Table = portal.GetTable("SELECT Account_Sales_Invoice_Account_ID, Account_Sales_Delivery_Account_ID FROM terpAccounts WHERE Account_ID=" & AccountId)
                If table.RowCount > 0 Then
                    tbi.Properties("SalesDocument_AddressInvoiceTo_Account_ID").ManagedValue = CLng(table.GetValue(0, "Account_Sales_Invoice_Account_ID"))
                    tbi.Properties("SalesDocument_AddressDeliveryNoteTo_Account_ID").ManagedValue = CLng(table.GetValue(0, "Account_Sales_Delivery_Account_ID"))
                Else
                    tbi.Properties("SalesDocument_AddressInvoiceTo_Account_ID").ManagedValue = Nothing
                    tbi.Properties("SalesDocument_AddressDeliveryNoteTo_Account_ID").ManagedValue = Nothing
                End If
            End If

            ' The header project follows the same rule as the lines in OnItemCreated.
            If SetProjectIdValue Then
                tbi.Properties("SalesDocument_Project_ID").ManagedValue = ProjectId
            End If

        End Sub
    End Class

End Namespace
