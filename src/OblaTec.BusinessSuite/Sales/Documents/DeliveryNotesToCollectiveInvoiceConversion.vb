' Converts one or more delivery notes into a single invoice and gives each delivery note its own
' subtotal line, with the copied lines hung under it. The base conversion drives the copy. This
' class hooks in by registering extra handlers and by checking each source against the target
' before its lines are copied. Subtotal work goes to a CollectiveConversionService bound to this
' instance, called in a fixed order: subtotal creation, parent assignment as each line is created,
' parent mapping before export, and mapping cleanup after import.
Imports OblaTec.BW2Browser
Imports OblaTec.BW2Browser.Tools
Imports Nortavex.Business
Imports OblaTec.BusinessSuite.SalesPurchaseBase.Documents
Imports OblaTec.BW2Browser.Database
Imports OblaTec.BW2Browser.BusinessObjects
Imports OblaTec.BW2Browser.Infos

Namespace Sales.Documents

    Public Class DeliveryNotesToCollectiveInvoiceConversion
        Inherits SalesDocumentConversion

        ''' <summary>
        ''' Shortcut constructor: the source and target business objects are fixed to the
        ''' delivery-note and invoice constants, and the application is taken from the portal.
        ''' </summary>
        Public Sub New(Portal As OblaTec.BW2Browser.Portal)
            Me.New(Portal.Application, Portal, Constants.Sales.Objects.DeliveryNote.Guid, Constants.Sales.Objects.Invoice.Guid)
        End Sub

        ''' <summary>
        ''' Created in the constructor with a reference back to this conversion, then used by every
        ''' subtotal-related override below.
        ''' </summary>
        Protected ConversionService As CollectiveConversionService

        Public Sub New(Application As Application, Portal As Portal, aSourceDocumentBoGuid As String, aTargetDocumentBoGuid As String)
            MyBase.New(Application, Portal, aSourceDocumentBoGuid, aTargetDocumentBoGuid)
            ConversionService = New CollectiveConversionService(Me)
        End Sub

        Protected Overrides ReadOnly Property BinaryCopyItemBOGuids As String()
            Get
                Return {
                    "cca7a878-b47d-4e41-a2e5-b859a1147deb" 'Sub total
                }
            End Get
        End Property

        Protected Overrides ReadOnly Property CopyItemBOGuids As String()
            Get
                Return {
                    "2302b62e-6a2e-4d5c-b2de-599054c823e8", 'Product
                    "d4dff730-df13-4574-a6c3-d61c80693d06" 'Discount Product
                }
            End Get
        End Property

        ''' <summary>
        ''' Handlers are added after the base ones and removed before them in RemoveDefaultHandlers,
        ''' so the two lists mirror each other; the two AfterCreateDocumentDelegate handlers are
        ''' registered in this order.
        ''' </summary>
        Protected Overrides Sub AddDefaultHandlers()
            MyBase.AddDefaultHandlers()

            AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetInvoice

            AddHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetAll

            AddHandler AfterCopyItemsDelegate, AddressOf AfterCopyItems_TargetInvoice
            AddHandler BeforeCopyItemsDelegate, AddressOf BeforeCopyItems_TargetInvoice
        End Sub

        Protected Overrides Sub RemoveDefaultHandlers()
            RemoveHandler BeforeCopyItemsDelegate, AddressOf BeforeCopyItems_TargetInvoice

            RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetInvoice
            RemoveHandler AfterCreateDocumentDelegate, AddressOf AfterDocumentCopy_TargetAll

            RemoveHandler AfterCopyItemsDelegate, AddressOf AfterCopyItems_TargetInvoice
            MyBase.RemoveDefaultHandlers()
        End Sub

        ''' <summary>
        ''' Called for each source before any of its lines are copied, so a delivery note whose
        ''' currency ID or account ID differs from the invoice cancels the conversion instead of
        ''' mixing lines. Subclasses may override it to change the checks.
        ''' </summary>
        Protected Overridable Sub AssertSourceDocumentProperties(sbi As SalesPurchaseBase.Documents.DocumentBase, tbi As SalesPurchaseBase.Documents.DocumentBase)
            'zu kopierende dokumente haben denselben Empfänger (Debitor)
            If (tbi.Properties("SalesDocument_Currency_ID").ValueAsInt64 <> sbi.Properties("SalesDocument_Currency_ID").ValueAsInt64) Then
                Throw New BW2CancelledException("CollectiveInvoice.DifferentCurrencies")
            End If
            If tbi.Properties("SalesDocument_Account_ID").ValueAsInt64 <> sbi.Properties("SalesDocument_Account_ID").ValueAsInt64 Then
                Throw New BW2CancelledException("CollectiveInvoice.DifferentAccounts")
            End If
        End Sub

        Protected Overrides Sub CopyDocumentItems(sbi As SalesPurchaseBase.Documents.DocumentBase, tbi As SalesPurchaseBase.Documents.DocumentBase, quantityCorrections As Dictionary(Of Long, Decimal), lineRestrictions As List(Of Long), dbs As DBScript)
            AssertSourceDocumentProperties(sbi, tbi)

            ' The restriction of the ProcessToCollectiveInvoice action is reused as an eligibility
            ' test. Placeholders are filled in from the source document and the text is evaluated;
            ' an empty result, "0", or "false" in any letter case cancels the conversion.
            Dim strCondition As String = DirectCast(sbi.BusinessObject.ActionInfos("ProcessToCollectiveInvoice"), OblaTec.BW2Browser.Infos.IUpdatableActionInfo).SqlRestriction

            If String.IsNullOrEmpty(strCondition) Then Throw New InvalidOperationException("Cannot retrieve restrictions for the action [ProcessToCollectiveInvoice]")
            strCondition = sbi.ReplaceSQL(strCondition, True)

            strCondition = TextConverter.EvalCondition(strCondition)

            If String.IsNullOrEmpty(strCondition) OrElse String.Compare(strCondition, "0") = 0 OrElse String.Compare(strCondition, "false", True) = 0 Then
                Throw New BW2CancelledException("CollectiveInvoice.BadDeliveryNoteStatus")
            End If

            ' The subtotal line is created and saved to the script before the base copy runs, so
            ' copied lines can be attached to it. Its caption is looked up with the language
            ' number padded to two digits, e.g. language 7 gives "07".
            ConversionService.CreateSubtotalLine(sbi, tbi, portal.Translation.GetFieldCaption("CollectiveInvoice.DeliveryNoteSubtotalName", Format(sbi.LanguageNumber, "00")), dbs).SaveAndCloseToDBScript(dbs)

            MyBase.CopyDocumentItems(sbi, tbi, quantityCorrections, lineRestrictions, dbs)
            ' Discount lines are copied last, after all regular items of this delivery note.
            ConversionService.CopyDocumentDiscountLines(sbi, tbi, dbs)
        End Sub

        Protected Overrides Sub OnItemCreated(tbi As SalesPurchaseBase.Documents.DocumentBase, sbi As SalesPurchaseBase.Documents.DocumentBase, sourceLine As BusinessObjects.BusinessItem, targetLine As BusinessObjects.BusinessItem)
            ' The parent subtotal is set before the base handler runs, so the line is already
            ' attached when base processing sees it.
            ConversionService.SetParentSubtotalLine(tbi, sbi, sourceLine, targetLine)
            MyBase.OnItemCreated(tbi, sbi, sourceLine, targetLine)
        End Sub

        Protected Overrides Sub OnBeforeDocumentItemExport(t As Table, iti As Portal.ItemTranslatorInfo)
            MyBase.OnBeforeDocumentItemExport(t, iti)
            ConversionService.SetParentSubtotalLine(t, iti)
        End Sub

        Protected Overrides Sub OnAfterDocumentItemImport(tbi As BusinessObjects.BusinessItem, sbi As BusinessObjects.BusinessItem, iti As Portal.ItemTranslatorInfo, dbs As DBScript)
            ' The subtotal mapping is cleaned up before the base import handler runs.
            ConversionService.CleanupSubtotalLineMapping(iti)
            MyBase.OnAfterDocumentItemImport(tbi, sbi, iti, dbs)
        End Sub

    End Class

End Namespace
