/*
 * Builds the choices for attaching a document to a credit statement line. The user can match an
 * existing debtor payment, creditor refund or single financial document, or create a new document
 * of each of those kinds. The constructor pairs each menu entry with a factory method in the
 * inherited menuFunctions table. When an entry is picked, its factory returns an
 * IProcessingBuilder, or null when the user picks nothing or a precondition fails.
 */
using System;

using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business.Finance.Processing.Builders;

using BCS = Nortavex.Business.Constants.Sales;
using BCP = Nortavex.Business.Constants.Purchase;
using BCF = Nortavex.Business.Constants.Finance;

using System.Windows.Forms;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Finance.Processing.ManualMatching
{
	/// <summary>
	/// Credit-side menus; the base class supplies loader, financialStatementItem, AccountId and the
	/// browse and site-check helpers called below.
	/// </summary>
	public class CreditTransactionAddBuilderMenus : TransactionAddBuilderMenus
	{
		/// <summary>
		/// Keys identifying each menu entry: the first three match an existing document, the last
		/// three create a new one.
		/// </summary>
		private const string AddDebtorPaymentMatchBuilderMenuKey = "AddDebtorPaymentMatchBuilder";
		private const string AddCreditorRefundMatchBuilderMenuKey = "AddCreditorRefundMatchBuilder";
		private const string AddFinancialDocumentMatchBuilderMenuKey = "AddFinancialDocumentMatchBuilder";
		private const string AddCreateDebtorPaymentBuilderMenuKey = "AddCreateDebtorPaymentBuilder";
		private const string AddCreateCreditorRefundBuilderMenuKey = "AddCreateCreditorRefundBuilder";
		private const string AddCreateFinancialDocumentBuilderMenuKey = "AddCreateFinancialDocumentBuilder";

        public CreditTransactionAddBuilderMenus(BusinessItem wizard,IDataLoader loader, FinancialStatementItem financialStatementItem, long accountId)
            : base(wizard,loader,financialStatementItem,accountId)
		{
            // Each existing-document entry combines a key, a name string and the document type's
            // Guid prefixed with "BusinessObject_", and pairs them with a method that lets the
            // user pick a document.
            menuFunctions.Add(AddBuilderMenu.CreateBuilderExistingDocument(AddDebtorPaymentMatchBuilderMenuKey, "finreceivablespayment", "BusinessObject_" + BCS.Objects.Payment.Guid), GetDebtorPaymentBuilder);
            menuFunctions.Add(AddBuilderMenu.CreateBuilderExistingDocument(AddCreditorRefundMatchBuilderMenuKey, "finreceivablesrepayment", "BusinessObject_" + BCP.Objects.Refund.Guid), GetCreditorRefundBuilder);
            // GetFinancialDocumentBuilder is not defined in this class, so it comes from
            // TransactionAddBuilderMenus and is shared with the debit menus.
            menuFunctions.Add(AddBuilderMenu.CreateBuilderExistingDocument(AddFinancialDocumentMatchBuilderMenuKey, "fingeneralledgerdocument", "BusinessObject_" + BCF.Objects.SingleDocument.Guid), GetFinancialDocumentBuilder);

            // New-document entries reuse the same name strings and Guids but point to factories
            // that create a fresh document for the account.
            menuFunctions.Add(AddBuilderMenu.CreateBuilderNewDocument(AddCreateDebtorPaymentBuilderMenuKey, "finreceivablespayment", "BusinessObject_" + BCS.Objects.Payment.Guid), GetCreateDebtorPaymentBuilder);
            menuFunctions.Add(AddBuilderMenu.CreateBuilderNewDocument(AddCreateCreditorRefundBuilderMenuKey, "finreceivablesrepayment", "BusinessObject_" + BCP.Objects.Refund.Guid), GetCreateCreditorRefundBuilder);
            menuFunctions.Add(AddBuilderMenu.CreateBuilderNewDocument(AddCreateFinancialDocumentBuilderMenuKey, "fingeneralledgerdocument", "BusinessObject_" + BCF.Objects.SingleDocument.Guid), GetCreateSingleFinancialDocumentBuilder);
		}

		/// <summary>
		/// A browse result of 0 means no payment was chosen and gives null. Otherwise the loaded
		/// data is cast to DebtorPayment, which throws InvalidCastException if the loader returns
		/// another type.
		/// </summary>
		private IProcessingBuilder GetDebtorPaymentBuilder()
		{
            long documentId = BrowseDebtorDocumentId(BCS.Objects.Payment.Id);
			if (documentId == 0)
				return null;
			return new ExistingDebtorPaymentBuilder(loader, financialStatementItem, (DebtorPayment)loader.LoadDocumentData(documentId));
		}

		/// <summary>
		/// Same flow as GetDebtorPaymentBuilder, but it browses creditor refunds and casts to
		/// CreditorRefund.
		/// </summary>
		private IProcessingBuilder GetCreditorRefundBuilder()
		{
            long documentId = BrowseCreditorDocumentId(BCP.Objects.Refund.Id);
			if (documentId == 0)
				return null;
			return new ExistingCreditorRefundBuilder(loader, financialStatementItem, (CreditorRefund)loader.LoadDocumentData(documentId));
		}

		/// <summary>
		/// AccountId 0 means no account is known. That check runs first, so
		/// CheckAndSetCompanySiteId and whatever it sets are skipped without an account; either
		/// failure returns null.
		/// </summary>
		private IProcessingBuilder GetCreateDebtorPaymentBuilder()
		{
			if (AccountId == 0)
				return null;
			if (!CheckAndSetCompanySiteId())
				return null;
			return new CreateDebtorPaymentBuilder(loader, financialStatementItem, AccountId);
		}

		/// <summary>
		/// Same guards and order as GetCreateDebtorPaymentBuilder, here for a new creditor refund.
		/// </summary>
		private IProcessingBuilder GetCreateCreditorRefundBuilder()
		{
			if (AccountId == 0)
				return null;
			if (!CheckAndSetCompanySiteId())
				return null;
			return new CreateCreditorRefundBuilder(loader, financialStatementItem, AccountId);
		}
	}
}
