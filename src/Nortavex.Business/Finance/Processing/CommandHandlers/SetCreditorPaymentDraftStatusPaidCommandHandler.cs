/*
 * Marks a creditor payment draft as paid and turns it into a payment. Handle opens the draft for
 * writing and checks its status through PaymentOrderItemDocumentValidator. It also checks that the
 * draft belongs to the command's payment order. It then sets the payment date, a complete invoice
 * status and the input currency rate from GetInputCurrencyRate, and saves the draft through
 * context.DbScript. Only after the draft is closed does it add a conversion from the PaymentDraft
 * object type to Payment to the same script, then drop the portal's cached item info for the
 * document.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite.Purchase.Documents;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Business;
using Nortavex.Business.Finance;
using Nortavex.Business.Finance.Processing;
using static Nortavex.Business.Constants.Purchase;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class SetCreditorPaymentDraftStatusPaidCommandHandler : CommandHandlerBase<SetCreditorPaymentDraftStatusPaidCommand>
    {
        /// <summary>
        /// One validator instance per handler, used to assert the draft's status before any of its
        /// properties are changed.
        /// </summary>
        private readonly PaymentOrderItemDocumentValidator paymentOrderItemDocumentValidator = new PaymentOrderItemDocumentValidator();

        public SetCreditorPaymentDraftStatusPaidCommandHandler (OblaTec.BW2Browser.Portal portal)
            : base(portal)
        {
        }
        public override void Handle(SetCreditorPaymentDraftStatusPaidCommand command, ProcessingContext context)
        {
            PaymentDraft document = this.Portal.OpenTypedItem<PaymentDraft>(command.DocumentId, Objects.PaymentDraft.Id, BusinessItem.OpenStyle.OpenForWrite);
            try
            {
                paymentOrderItemDocumentValidator.AssertCreditorDocumentStatusInPaymentOrder(document);

                Int64 documentPaymentOrderId = document.Properties["PurchaseDocument_PaymentOrder_ID"].ValueAsInt64;
                // A draft linked to a different payment order is refused, so confirming one order
                // cannot mark another order's draft as paid.
                if (documentPaymentOrderId != command.PaymentOrderId)
                    throw new InvalidOperationException(
                        $"Document [{document.Properties["PurchaseDocument_Number"]}] refers to payment order [{documentPaymentOrderId}]." +
                        $" Expecting [{command.PaymentOrderId}]");

                document.Properties["PurchaseDocument_Date"].ManagedValue = command.PaymentDate;
                document.Properties["PurchaseDocument_Invoice_Status_Dimension_ID"].ManagedValue = Constants.Purchase.Dimensions.InvoiceStatusComplete.Id;
                document.Properties["PurchaseDocument_Input_CurrencyRate"].ManagedValue = this.GetInputCurrencyRate(command, document);

                document.SaveAndCloseToDBScript(context.DbScript, false);
            }
            finally
            {
                // Runs even when a check or the save throws, so the draft opened for writing is
                // not left open.
                BusinessItem.CloseItemIfOpen(document);
            }

            context.DbScript.AddConvertTo(
                command.DocumentId,
                context.DbScript.Portal.ConfigurationInfo.BusinessObjectInfos[Objects.PaymentDraft.Guid],
                context.DbScript.Portal.ConfigurationInfo.BusinessObjectInfos[Objects.Payment.Guid],
                false,
                true);

            context.DbScript.Portal.RemoveItemInfoCache(command.DocumentId, context.DbScript.Portal.GetItemGUIDbyID(command.DocumentId));
        }

        /// <summary>
        /// Returns the rate stored on the draft. A transaction-to-bank rate other than 1 wins,
        /// scaled by the bank-to-company cross rate when the bank account is not in company
        /// currency. Otherwise the draft-to-company cross rate on the payment date is used.
        /// Example: transaction rate 0.5 with the bank account in another currency and a cross rate
        /// of 2 gives 1.0.
        /// </summary>
        private decimal GetInputCurrencyRate(
            SetCreditorPaymentDraftStatusPaidCommand command,
            PaymentDraft biDocument)
        {
            ICurrencyCalculator currencyCalculator = ContainerFactory.GetItem<ICurrencyCalculator>();

            decimal inputCurrencyRate = 1;

            Int64 documentCompanyId = biDocument.CompanyId;
            Int64 documentCurrencyId = biDocument.CurrencyId;
            Int64 companyCurrencyId = currencyCalculator.GetCompanyCurrency(documentCompanyId).Id;

            // A command rate of exactly 1 is treated like a missing one and falls through to the
            // cross-rate branch.
            if (command.TransactionToBankAccountCurrencyRate.HasValue
                && command.TransactionToBankAccountCurrencyRate.Value != 1)
            {
                inputCurrencyRate = command.TransactionToBankAccountCurrencyRate.Value;

                if (command.BankAccountCurrencyId != companyCurrencyId)
                {
                    inputCurrencyRate *= currencyCalculator.GetCrossRate(
                        command.BankAccountCurrencyId,
                        companyCurrencyId,
                        documentCompanyId,
                        command.PaymentDate);
                }
            }
            else
            {
                inputCurrencyRate = currencyCalculator.GetCrossRate(
                    documentCurrencyId,
                    companyCurrencyId,
                    documentCompanyId,
                    command.PaymentDate);
            }

            // A draft already in company currency must end with rate 1. For example, a transaction
            // rate of 0.5 with the bank account also in company currency skips the cross-rate
            // multiply, stays 0.5 and throws here.
            if (companyCurrencyId == documentCurrencyId && inputCurrencyRate != 1)
                throw new InvalidOperationException("Input currency rate is not 1 for document with currency equal to company currency");

            return inputCurrencyRate;
        }
    }
}
