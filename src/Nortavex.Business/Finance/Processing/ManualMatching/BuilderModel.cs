/*
 * Wraps one processing builder for the manual matching wizard and reads its account, caption, main
 * document and clearing documents by switching on the builder's concrete type. Captions are
 * localizable messages built from three templates: create for a document, create for an account,
 * and match to an existing document. They are filled from the builder's bank transaction and from
 * translation keys formed as "BusinessObject_" plus an object Guid constant. Builder types a
 * switch does not list fall to its default: the type name as caption, no main document, no
 * documents. Clearing documents can be changed only when the builder is a clearing builder.
 */
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Processing.Builders;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.ManualMatching
{
	public class BuilderModel
	{
		/// <summary>
		/// A model outside any collection (a menu entry's builder): Id 0, as collections count from 1.
		/// </summary>
		public BuilderModel( IProcessingBuilder builder )
			: this( builder, 0 )
		{
		}

		/// <summary>
		/// The collection passes its own counter value here, and callers later look the model up by
		/// this Id.
		/// </summary>
		public BuilderModel( IProcessingBuilder builder, long id )
		{
			this.Builder = builder;
			this.Id = id;
		}

		public long Id { get; }

		public IProcessingBuilder Builder { get; }

		/// <summary>
		/// The four create-payment and create-refund builders carry their own account. Every other
		/// builder takes the account of its first document, so the result follows the order of
		/// Documents. It is 0 when there are no documents, for example for a
		/// CreateSingleFinancialDocumentBuilder or an unlisted type.
		/// </summary>
		public long AccountId
		{
			get
			{
				switch ( this.Builder )
				{
					case CreateCreditorPaymentBuilder b: return b.AccountId;
					case CreateCreditorRefundBuilder b: return b.AccountId;
					case CreateDebtorPaymentBuilder b: return b.AccountId;
					case CreateDebtorRefundBuilder b: return b.AccountId;
				}

				if ( !this.Documents.Any() )
				{
					return 0;
				}
				return this.Documents.First().AccountId;
			}
		}
		
		public LocalizableMessage Caption
		{
			get
			{
				// Cases are tried top to bottom and the first matching type wins; each one calls
				// the GetLocalizableMessage overload for that type.
				switch ( this.Builder )
				{
					case CreditorInvoiceCreatePaymentBuilder b: return GetLocalizableMessage( builder: b );
					case CreditorInvoiceExistingPaymentBuilder b: return GetLocalizableMessage( builder: b );
					case ExistingCreditorPaymentBuilder b: return GetLocalizableMessage( builder: b );
					case CreateCreditorPaymentBuilder b: return GetLocalizableMessage( builder: b );
					case CreateDebtorRefundBuilder b: return GetLocalizableMessage( builder: b );
					case ExistingDebtorRefundBuilder b: return GetLocalizableMessage( builder: b );
					case ExistingDebtorPaymentBuilder b: return GetLocalizableMessage( builder: b );
					case ExistingSingleFinancialDocumentBuilder b: return GetLocalizableMessage( builder: b );
					case DebtorInvoiceCreatePaymentBuilder b: return GetLocalizableMessage( b );
					case DebtorInvoiceExistingPaymentBuilder b: return GetLocalizableMessage( b );
					case CreateDebtorPaymentBuilder b: return GetLocalizableMessage( builder: b );
					case CreateCreditorRefundBuilder b: return GetLocalizableMessage( builder: b );
					case CreateSingleFinancialDocumentBuilder b: return GetLocalizableMessage( builder: b );
					// ClearedDebtorInvoiceCreatePaymentBuilder has no case here, so its caption is
					// its type name, used both as text and as translation key.
					default: return new LocalizableMessage( text: this.Builder.GetType().Name, translationKey: this.Builder.GetType().Name );
				}
			}
		}
		
		public DocumentData MainDocument
		{
			get
			{
				// For invoice-create builders the main document is the invoice being paid; for
				// existing-payment and refund builders it is that payment or refund. Create-only
				// builders and single-document builders get null, so callers must handle null.
				switch ( this.Builder )
				{
					case CreditorInvoiceCreatePaymentBuilder b: return b.Invoice;
					case CreditorInvoiceExistingPaymentBuilder b: return b.Payment;
					case ExistingCreditorPaymentBuilder b: return b.Payment;
					case ExistingDebtorRefundBuilder b: return b.DebtorRefund;
					case ExistingDebtorPaymentBuilder b: return b.Payment;
					case DebtorInvoiceCreatePaymentBuilder b: return b.Invoice;
					case DebtorInvoiceExistingPaymentBuilder b: return b.Payment;
					case ClearedDebtorInvoiceCreatePaymentBuilder b: return b.Invoice;
					default: return null;
				}
			}
		}
		
		public IEnumerable<DocumentData> Documents
		{
			get
			{
				// Each listed case returns a new list or array, so changing the result leaves the
				// builder's own DocumentsForClearing untouched; use AddDocumentForClearing and
				// RemoveDocumentForClearing to change that.
				switch ( this.Builder )
				{
					case CreditorInvoiceCreatePaymentBuilder b: return b.DocumentsForClearing.ToList();
					case CreditorInvoiceExistingPaymentBuilder b: return b.DocumentsForClearing.ToList();
					case ExistingCreditorPaymentBuilder b: return b.DocumentsForClearing.ToList();
					// This builder has no clearing documents here; its only document is the refund
					// itself.
					case ExistingDebtorRefundBuilder b: return new DocumentData[] { b.DebtorRefund };
					case ExistingDebtorPaymentBuilder b: return b.DocumentsForClearing.ToList();
					case DebtorInvoiceCreatePaymentBuilder b: return b.DocumentsForClearing.ToList();
					case DebtorInvoiceExistingPaymentBuilder b: return b.DocumentsForClearing.ToList();
					case ClearedDebtorInvoiceCreatePaymentBuilder b: 
						// The invoice is placed ahead of the clearing documents, so AccountId,
						// which reads the first document, takes the invoice's account.
						List<DocumentData> documents = new[] { (DocumentData)b.Invoice }.ToList();
						documents.AddRange(b.DocumentsForClearing);
						return documents;
					default: return Enumerable.Empty<DocumentData>();
				}
			}
		}
		
		public void AddDocumentForClearing( DocumentData document )
		{
			// Builders that are not clearing builders are left unchanged without any error.
			if ( !( this.Builder is IClearingBuilder cb ) )
			{
				return;
			}
			cb.DocumentsForClearing.Add( document );
		}
		
		public void RemoveDocumentForClearing( DocumentData document )
		{
			if ( !( this.Builder is IClearingBuilder cb ) )
			{
				return;
			}
			// The entry is removed by the document's DocumentId rather than by the object passed
			// in.
			cb.DocumentsForClearing.Remove( document.DocumentId );
		}

		/// <summary>
		/// Builds the "create X for document Y" caption. The amount (template asks for two
		/// decimals) and the currency (short form) come from the bank transaction. The new and
		/// target document types are set as translations, and the target's number as plain text.
		/// </summary>
		private LocalizableMessage GetLocalizableMessageCreateNewDocumentForDocument( 
			IBankTransaction bankTransaction,  
			string newDocumentTypeTranslationKey, 
			string documentTypeTranslationKey, 
			string documentNumber )
		{
			LocalizableMessage captionMessage = new LocalizableMessage( "FinancialMatchingWizard.ExecuteBuilderText.CreateNewDocumentForDocument", "Create [{newDocutmentType}] for [{amount:f2}] [{currencyId:short}] for [{documentType}] [{documentNumber}]");
			captionMessage.SetTranslation( "newDocutmentType", newDocumentTypeTranslationKey );
			captionMessage.SetDecimal( "amount", bankTransaction.Amount );
			captionMessage.SetId( "currencyId", bankTransaction.TransactionCurrencyId );
			captionMessage.SetTranslation( "documentType", documentTypeTranslationKey );
			captionMessage.SetString( "documentNumber", documentNumber );
			return captionMessage;
		}

		private LocalizableMessage GetLocalizableMessageCreateNewDocument(
			IBankTransaction bankTransaction,
			string newDocumentTypeTranslationKey )
		{
			// Names the account instead of a document. The account id comes from this model's
			// AccountId, so it is 0 when that property finds none.
			LocalizableMessage captionMessage = new LocalizableMessage( "FinancialMatchingWizard.ExecuteBuilderText.CreateNewDocument", "Create [{newDocutmentType}] for [{amount:f2}] [{currencyId:short}] for account [{accountId:medium}]" );
			captionMessage.SetTranslation( "newDocutmentType", newDocumentTypeTranslationKey );
			captionMessage.SetDecimal( "amount", bankTransaction.Amount );
			captionMessage.SetId( "currencyId", bankTransaction.TransactionCurrencyId );
			captionMessage.SetId( "accountId", AccountId );
			return captionMessage;
		}

		private LocalizableMessage GetLocalizableMessageExistingDocument(
			IBankTransaction bankTransaction,
			string documentTypeTranslationKey,
			string documentNumber )
		{
			// Names the existing document's type and number together with the bank transaction's
			// amount and currency; no new document type is involved here.
			LocalizableMessage captionMessage = new LocalizableMessage( "FinancialMatchingWizard.ExecuteBuilderText.ExistingDocument", "Match to existing [{documentType}] [{documentNumber}] for [{amount:f2}] [{currencyId:short}]" );
			captionMessage.SetDecimal( "amount", bankTransaction.Amount );
			captionMessage.SetId( "currencyId", bankTransaction.TransactionCurrencyId );
			captionMessage.SetTranslation( "documentType", documentTypeTranslationKey );
			captionMessage.SetString( "documentNumber", documentNumber );
			return captionMessage;
		}		
		
		private LocalizableMessage GetLocalizableMessage( CreditorInvoiceCreatePaymentBuilder builder ) 
		{
			// Paying a purchase invoice with a new payment: the new type is the purchase payment,
			// the target type is the purchase invoice, and the number is taken from the builder's
			// invoice.
			return GetLocalizableMessageCreateNewDocumentForDocument
			(
				bankTransaction: builder.BankTransaction,  
				newDocumentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Purchase.Objects.Payment.Guid, 
				documentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Purchase.Objects.Invoice.Guid, 
				documentNumber: builder.Invoice.DocumentNumber
			);
		}
		
		private LocalizableMessage GetLocalizableMessage( CreditorInvoiceExistingPaymentBuilder builder )
		{
			// This builder and ExistingCreditorPaymentBuilder below produce the same caption,
			// naming the builder's purchase payment.
			return GetLocalizableMessageExistingDocument
			(
				bankTransaction: builder.BankTransaction,
				documentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Purchase.Objects.Payment.Guid,
				documentNumber: builder.Payment.DocumentNumber
			);
		}		

		private LocalizableMessage GetLocalizableMessage( ExistingCreditorPaymentBuilder builder )
		{
			return GetLocalizableMessageExistingDocument
			(
				bankTransaction: builder.BankTransaction,
				documentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Purchase.Objects.Payment.Guid,
				documentNumber: builder.Payment.DocumentNumber
			);
		}

		private LocalizableMessage GetLocalizableMessage( ExistingDebtorPaymentBuilder builder )
		{
			// Sales side of the existing-payment caption, using the sales payment object type.
			return GetLocalizableMessageExistingDocument
			(
				bankTransaction: builder.BankTransaction,
				documentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Sales.Objects.Payment.Guid,
				documentNumber: builder.Payment.DocumentNumber
			);
		}

		private LocalizableMessage GetLocalizableMessage( ExistingSingleFinancialDocumentBuilder builder )
		{
			// The single financial document's number is passed through ToString before being set
			// as text.
			return GetLocalizableMessageExistingDocument
			(
				bankTransaction: builder.BankTransaction,
				documentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Finance.Objects.SingleDocument.Guid,
				documentNumber: builder.FinancialDocument.DocumentNumber.ToString()
			);
		}

		private LocalizableMessage GetLocalizableMessage( CreateCreditorPaymentBuilder builder )
		{
			return GetLocalizableMessageCreateNewDocument
			(
				bankTransaction: builder.BankTransaction,  
				newDocumentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Purchase.Objects.Payment.Guid 
			);
		}

		private LocalizableMessage GetLocalizableMessage( CreateDebtorRefundBuilder builder )
		{
			// The debtor refund uses the sales refund object type; the creditor refund further
			// down uses the purchase refund type.
			return GetLocalizableMessageCreateNewDocument
			(
				bankTransaction: builder.BankTransaction,  
				newDocumentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Sales.Objects.Refund.Guid 
			);
		}

		private LocalizableMessage GetLocalizableMessage( ExistingDebtorRefundBuilder builder )
		{
			return GetLocalizableMessageExistingDocument
			(
				bankTransaction: builder.BankTransaction,
				documentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Sales.Objects.Refund.Guid,
				documentNumber: builder.DebtorRefund.DocumentNumber
			);
		}

		private LocalizableMessage GetLocalizableMessage( DebtorInvoiceCreatePaymentBuilder builder )
		{
			// Sales counterpart of the creditor invoice caption: a sales payment is created for a
			// sales invoice.
			return GetLocalizableMessageCreateNewDocumentForDocument
			(
				bankTransaction: builder.BankTransaction,  
				newDocumentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Sales.Objects.Payment.Guid, 
				documentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Sales.Objects.Invoice.Guid, 
				documentNumber: builder.Invoice.DocumentNumber
			);
		}
		
		private LocalizableMessage GetLocalizableMessage( DebtorInvoiceExistingPaymentBuilder builder )
		{
			return GetLocalizableMessageExistingDocument
			(
				bankTransaction: builder.BankTransaction,
				documentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Sales.Objects.Payment.Guid,
				documentNumber: builder.Payment.DocumentNumber
			);
		}		

		private LocalizableMessage GetLocalizableMessage( CreateDebtorPaymentBuilder builder )
		{
			return GetLocalizableMessageCreateNewDocument
			(
				bankTransaction: builder.BankTransaction,  
				newDocumentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Sales.Objects.Payment.Guid 
			);
		}		

		private LocalizableMessage GetLocalizableMessage( CreateCreditorRefundBuilder builder )
		{
			return GetLocalizableMessageCreateNewDocument
			(
				bankTransaction: builder.BankTransaction,  
				newDocumentTypeTranslationKey: "BusinessObject_" + Nortavex.Business.Constants.Purchase.Objects.Refund.Guid
			);
		}

		private LocalizableMessage GetLocalizableMessage( CreateSingleFinancialDocumentBuilder builder )
		{
			// This caption names neither a document nor an account; only the amount and currency
			// are filled.
			LocalizableMessage captionMessage = new LocalizableMessage( "FinancialMatchingWizard.ExecuteBuilderText.CreateNewSingleFinancialDocument", "Create single financial document for [{amount:f2}] [{currencyId:short}]" );
			captionMessage.SetDecimal( "amount", builder.BankTransaction.Amount );
			captionMessage.SetId( "currencyId", builder.BankTransaction.TransactionCurrencyId );
			return captionMessage;
		}
	}
}
