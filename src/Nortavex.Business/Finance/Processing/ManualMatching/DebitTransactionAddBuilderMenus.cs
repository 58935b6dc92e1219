/*
 * Builds the choices for attaching a document to a debit statement line. The user can match an
 * existing creditor payment, debtor refund or single financial document, or create a new document
 * of each of those kinds. The constructor registers each menu entry with its factory in the
 * inherited menuFunctions table. A factory returns an IProcessingBuilder, or null when the user
 * picks nothing, no account is set or the site check fails.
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
	/// Debit-side menus, mirroring CreditTransactionAddBuilderMenus with the roles of debtor and
	/// creditor swapped.
	/// </summary>
	public class DebitTransactionAddBuilderMenus : TransactionAddBuilderMenus
	{
		/// <summary>
		/// Keys identifying each menu entry: the first three match an existing document, the last
		/// three create a new one.
		/// </summary>
		private const string AddCreditorPaymentMatchBuildeMenuKey = "AddCreditorPaymentMatchBuilder";
		private const string AddDebtorRefundMatchBuilderMenuKey = "AddDebtorRefundMatchBuilder";
		private const string AddFinancialDocumentMatchBuilderMenuKey = "AddFinancialDocumentMatchBuilder";
		private const string AddCreateCreditorPaymentBuilderMenuKey = "AddCreateCreditorPaymentBuilder";
		private const string AddCreateDebtorRefundBuilderMenuKey = "AddCreateDebtorRefundBuilder";
		private const string AddCreateFinancialDocumentBuilderMenuKey = "AddCreateFinancialDocumentBuilder";

        public DebitTransactionAddBuilderMenus(BusinessItem wizard,IDataLoader loader, FinancialStatementItem financialStatementItem, long accoundId)
            : base(wizard,loader,financialStatementItem,accoundId)
		{
            // Each existing-document entry pairs a key, a name string and the document type's
            // "BusinessObject_" Guid with a method that lets the user pick a document.
            menuFunctions.Add(AddBuilderMenu.CreateBuilderExistingDocument(AddCreditorPaymentMatchBuildeMenuKey, "finpayablespayment", "BusinessObject_" + BCP.Objects.Payment.Guid), GetCreditorPaymentBuilder);
            menuFunctions.Add(AddBuilderMenu.CreateBuilderExistingDocument(AddDebtorRefundMatchBuilderMenuKey, "finreceivablesrepayment", "BusinessObject_" + BCS.Objects.Refund.Guid), GetDebtorRefundBuilder);
            // GetFinancialDocumentBuilder and GetCreateSingleFinancialDocumentBuilder are not
            // defined here, so they come from TransactionAddBuilderMenus.
            menuFunctions.Add(AddBuilderMenu.CreateBuilderExistingDocument(AddFinancialDocumentMatchBuilderMenuKey, "fingeneralledgerdocument", "BusinessObject_" + BCF.Objects.SingleDocument.Guid), GetFinancialDocumentBuilder);

            // New-document entries reuse the same name strings and Guids, but their factories
            // create a fresh document for AccountId.
            menuFunctions.Add(AddBuilderMenu.CreateBuilderNewDocument(AddCreateCreditorPaymentBuilderMenuKey, "finpayablespayment", "BusinessObject_" + BCP.Objects.Payment.Guid), GetCreateCreditorPaymentBuilder);
            menuFunctions.Add(AddBuilderMenu.CreateBuilderNewDocument(AddCreateDebtorRefundBuilderMenuKey, "finreceivablesrepayment", "BusinessObject_" + BCS.Objects.Refund.Guid), GetCreateDebtorRefundBuilder);
            menuFunctions.Add(AddBuilderMenu.CreateBuilderNewDocument(AddCreateFinancialDocumentBuilderMenuKey, "fingeneralledgerdocument", "BusinessObject_" + BCF.Objects.SingleDocument.Guid), GetCreateSingleFinancialDocumentBuilder);
		}

		/// <summary>
		/// AccountId 0 returns null before CheckAndSetCompanySiteId runs, so the site is only
		/// checked and set when an account exists.
		/// </summary>
		private IProcessingBuilder GetCreateDebtorRefundBuilder()
		{
			if (AccountId == 0)
				return null;
			if (!CheckAndSetCompanySiteId())
				return null;
			return new CreateDebtorRefundBuilder(loader, financialStatementItem, AccountId);
		}

		/// <summary>
		/// Same guard order as GetCreateDebtorRefundBuilder, here for a new creditor payment.
		/// </summary>
		private IProcessingBuilder GetCreateCreditorPaymentBuilder()
		{
			if (AccountId == 0)
				return null;
			if (!CheckAndSetCompanySiteId())
				return null;
			return new CreateCreditorPaymentBuilder(loader, financialStatementItem, AccountId);
		}


		/// <summary>
		/// A browse result of 0 means no refund was chosen. Otherwise the loaded data must be a
		/// DebtorRefund, or the cast throws InvalidCastException.
		/// </summary>
		private IProcessingBuilder GetDebtorRefundBuilder()
		{
            long documentId = BrowseDebtorDocumentId(BCS.Objects.Refund.Id);
			if (documentId == 0)
				return null;
			return new ExistingDebtorRefundBuilder(loader, financialStatementItem, (DebtorRefund)loader.LoadDocumentData(documentId));
		}

		/// <summary>
		/// Same flow for creditor payments: a browse result of 0 gives null, and otherwise the
		/// loaded document is cast to CreditorPayment.
		/// </summary>
		private IProcessingBuilder GetCreditorPaymentBuilder()
		{
            long documentId = BrowseCreditorDocumentId(BCP.Objects.Payment.Id);
			if (documentId == 0)
				return null;
			return new ExistingCreditorPaymentBuilder(loader, financialStatementItem, (CreditorPayment)loader.LoadDocumentData(documentId));
		}
	}
}
