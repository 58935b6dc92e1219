using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Reflection;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Finance.Processing;
using Nortavex.Business.Finance.Processing.Structures;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.ObjectModel;
using OblaTec.BW2Browser.BusinessObjects;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// A bank statement processed by the registered statement processor: a debit whose end-to-end id
    /// names a supplier payment draft is matched to the draft's open payment order line.
    /// </summary>
    public class StatementMatchingTests
    {
        [Fact]
        public void DebitIsMatchedToTheOpenPaymentOrderLineOfItsDocument()
        {
            var portal = Program.Join();
            // The start item a login leaves, and the context item part 011 makes on first use for
            // the portal's SQL templates (under Mono no item of the portal's configuration is made).
            var start = LoggedInPortal.OpenedItem(1, 1);
            portal.Application.InitializedStartItem(start);
            ((ConcurrentDictionary<string, BusinessItem>)typeof(PortalExtensions).GetField("businessItems", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null))["32fe57cc-0674-46c2-bd90-b106723e7b21"] = start;
            var booked = new DateTime(2026, 12, 18);
            const string bankAccount = "BankAccount_ID, BankAccount_Company_ID, BankAccount_CompanySite_ID, BankAccount_FinancialAccount_ID, BankAccount_ChargeProcessingMode, BankAccount_IBAN, BankAccount_BookingDateProcessingMode";
            object[] account = { 5L, 2L, 0L, 1L, 0L, "CH9300762011623852957", 0L };
            // The debit of 98.00 for document 7 (end-to-end id "7" and "1" for a positive id).
            LoggedInPortal.Rows("JOIN terpFinancialStatementsItems ON FinancialStatement_ID", bankAccount + ", FinancialStatement_ID, FinancialStatement_BOID, FinancialStatementItem_ID, FinancialStatementItem_BOID, " +
                "FinancialStatementItem_EndToEndId, FinancialStatementItem_Status, FinancialStatementItem_Currency_ID, FinancialStatementItem_Transaction_Currency_ID, FinancialStatementItem_Transaction_CurrencyRate, " +
                "FinancialStatementItem_AmountBAC, FinancialStatementItem_Amount, FinancialStatementItem_TransactionCode, FinancialStatementItem_BookingDate, FinancialStatementItem_ValueDate, FinancialStatementItem_CreditDebitType, " +
                "FinancialStatementItem_CounterpartyName, FinancialStatementItem_CounterpartyAddress, FinancialStatementItem_ReferenceId, FinancialStatementItem_ReferenceIdType, FinancialStatementItem_ReferenceInformation, FinancialStatementItem_AdditionalReferenceInformation",
                account.Concat(new object[] { 300L, 1L, 301L, 1L, "71", 0L, 1L, 1L, 1m, 98m, 98m, "", booked, booked, 1L, "Holz AG", "", "", 0L, "", "" }).ToArray());
            LoggedInPortal.Rows("WHERE FinancialStatementItem_Related_FinancialStatement_ID = 300", "FinancialStatementItem_ID");
            LoggedInPortal.Rows("WHERE FinancialStatement_ID = 300", "FinancialStatement_ID, FinancialStatement_BOID, FinancialStatement_MessageId, FinancialStatement_Status, FinancialStatement_Date, FinancialStatement_BankAccount_ID",
                300L, 1L, "MSG-1", 0L, booked, 5L);
            LoggedInPortal.Rows("WHERE PurchaseDocument_ID = 7", "PurchaseDocument_BOID, PurchaseDocument_ID, PurchaseDocument_Number, PurchaseDocument_Date, PurchaseDocument_BankAccount_ID, PurchaseDocument_Company_ID, " +
                "PurchaseDocument_CompanySite_ID, PurchaseDocument_Account_ID, PurchaseDocument_AccountContact_ID, PurchaseDocument_FinancialAccount_ID, PurchaseDocument_Project_ID, PurchaseDocument_Personnel_ID, " +
                "PurchaseDocument_Language_Dimension_ID, PurchaseDocument_DebtorRelationGuid, PurchaseDocument_RelationGuid, PurchaseDocument_Currency_ID, PurchaseDocument_CC_Currency_ID, PurchaseDocument_CurrencyRate, " +
                "PurchaseDocument_AmountTotal, PurchaseDocument_DateClearing, PurchaseDocument_Edit_Status_Dimension_ID, FinancialStatementItemRelationExists, PurchaseDocument_PaymentOrder_ID",
                Constants.Purchase.Objects.PaymentDraft.Id, 7L, "Z-7", booked.AddDays(-30), 5L, 2L, 0L, 500L, 0L, 0L, 0L, 0L, 0L, "g7", "", 1L, 1L, 1m, 98m, booked, Constants.Purchase.Dimensions.EditStatusReleased.Id, "False", 55L);
            // Its payment order lines: one refused and confirmed so in order 54, one accepted by the
            // bank (Successful, not yet confirmed) in order 55; neither sent on the booking day.
            LoggedInPortal.Rows("WHERE PurchasePaymentOrderItem_PurchaseDocument_ID = 7", bankAccount + ", PaymentOrder_BankAccount_ID, PurchasePaymentOrderItem_ID, PurchasePaymentOrderItem_PaymentOrder_ID, " +
                "PurchasePaymentOrderItem_PurchaseDocument_ID, PurchasePaymentOrderItem_Status, PurchasePaymentOrderItem_CurrencyRate, PurchasePaymentOrderItem_PaymentDate, PurchasePaymentOrderItem_Amount, " +
                "PurchasePaymentOrderItem_InstructionDate, PurchaseDocument_Currency_ID, PurchaseDocument_Number",
                account.Concat(new object[] { 5L, 501L, 54L, 7L, 3L, 1m, booked.AddDays(-10), 98m, booked.AddDays(-10), 1L, "Z-7" })
                    .Concat(account).Concat(new object[] { 5L, 502L, 55L, 7L, 2L, 1m, booked.AddDays(-3), 98m, booked.AddDays(-3), 1L, "Z-7" }).ToArray());
            LoggedInPortal.Rows("PaymentOrderItem_PaymentOrder_ID = 55", "PaymentOrderItem_ID", 502L);

            var result = ContainerFactory.GetItem<IFinancialStatementProcessor>().ProcessMessage(new ItemUniqueId(300, 1));

            // Matched to the Successful line 502: the job completes it and asks for the open lines
            // of its order 55 (the only order given) to close it; unmatched, the line ends in "Can
            // not find suitable payment order", matched to another order in "no open items".
            Assert.Null(result.ItemResults.Single().Text);
        }

        // A debtor payment of 98.50 related to invoice 8 is found by its amount also where the
        // user's culture writes a decimal comma.
        [Fact]
        public void RelatedDebtorPaymentIsFoundByItsAmountUnderADecimalCommaCulture()
        {
            var portal = Program.Join();
            var start = LoggedInPortal.OpenedItem(1, 1);
            portal.Application.InitializedStartItem(start);
            ((ConcurrentDictionary<string, BusinessItem>)typeof(PortalExtensions).GetField("businessItems", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null))["32fe57cc-0674-46c2-bd90-b106723e7b21"] = start;
            var booked = new DateTime(2026, 12, 18);
            LoggedInPortal.Rows("SalesDocument_AmountTotal = 98.50", "SalesDocument_BOID, SalesDocument_ID, SalesDocument_Number, SalesDocument_Date, SalesDocument_BankAccount_ID, SalesDocument_Company_ID, " +
                "SalesDocument_CompanySite_ID, SalesDocument_Account_ID, SalesDocument_AccountContact_ID, SalesDocument_FinancialAccount_ID, SalesDocument_Project_ID, SalesDocument_Personnel_ID, " +
                "SalesDocument_Language_Dimension_ID, SalesDocument_DebtorRelationGuid, SalesDocument_RelationGuid, SalesDocument_Currency_ID, SalesDocument_CC_Currency_ID, SalesDocument_CurrencyRate, " +
                "SalesDocument_AmountTotal, SalesDocument_DateClearing, SalesDocument_Edit_Status_Dimension_ID, FinancialStatementItemRelationExists",
                Constants.Sales.Objects.Payment.Id, 9L, "Z-9", booked, 5L, 2L, 0L, 500L, 0L, 0L, 0L, 0L, 0L, "g8", "", 1L, 1L, 1m, 98.5m, booked, Constants.Sales.Dimensions.EditStatusReleased.Id, "False");
            var invoice = new DebtorInvoice { DebtorRelationGuid = "g8" };
            invoice.SetUniqueId(new ItemUniqueId(8, Constants.Sales.Objects.Invoice.Id));
            var culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try
            {
                var payments = ContainerFactory.GetItem<IDataLoader>().FindRelatedDebtorPayments(invoice, 98.50m).ToList();

                Assert.Equal(9, Assert.Single(payments).DocumentId);
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }
}
