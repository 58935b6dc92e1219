/*
 * Drives the container's financial statement processor against canned database rows. Each
 * LoggedInPortal.Rows call answers queries containing its SQL fragment with the given columns and
 * values in order. The test joins the portal, installs an opened start item, and puts that item
 * into a private cache by reflection. It then defines rows for the statement and its line, for the
 * invoice, and for the payment. Finally it processes statement 300 and reads the one line result.
 */
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Reflection;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Finance.Processing;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Nortavex.ObjectModel;
using OblaTec.BW2Browser.BusinessObjects;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// Statement lines matched automatically by the registered statement processor, line by line.
    /// </summary>
    public class AutomaticProcessorTests
    {
        // A debit whose end-to-end id names cleared supplier invoice 7, whose payment was drawn on
        // another bank account: the match is refused, and the statement line, which the database
        // no longer holds, cannot be opened to note why. The refusal comes back as the line's result.
        [Fact]
        public void RefusedLineWhoseItemCannotBeOpenedIsReportedInItsResult()
        {
            // Program.Join returns the portal that the canned rows and the container work on.
            var portal = Program.Join();
            var start = LoggedInPortal.OpenedItem(1, 1);
            // The start item is set before any processing that reads the application's start item.
            portal.Application.InitializedStartItem(start);
            ((ConcurrentDictionary<string, BusinessItem>)typeof(PortalExtensions).GetField("businessItems", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null))["32fe57cc-0674-46c2-bd90-b106723e7b21"] = start;
            var booked = new DateTime(2026, 12, 18);
            // The bank-account columns shared by the statement query. The values in account follow
            // the same order: id 5, company 2, site 0, financial account 1, mode 0, IBAN, mode 0.
            const string bankAccount = "BankAccount_ID, BankAccount_Company_ID, BankAccount_CompanySite_ID, BankAccount_FinancialAccount_ID, BankAccount_ChargeProcessingMode, BankAccount_IBAN, BankAccount_BookingDateProcessingMode";
            object[] account = { 5L, 2L, 0L, 1L, 0L, "CH9300762011623852957", 0L };
            // One joined row, the account values followed by 21 statement and line values in
            // column order. The line is 301 of statement 300, with end-to-end id "71", amount 98
            // in both amount columns, credit/debit type 1 and counterparty "Holz AG". Adding a
            // column needs a value at the same position.
            LoggedInPortal.Rows("JOIN terpFinancialStatementsItems ON FinancialStatement_ID", bankAccount + ", FinancialStatement_ID, FinancialStatement_BOID, FinancialStatementItem_ID, FinancialStatementItem_BOID, " +
                "FinancialStatementItem_EndToEndId, FinancialStatementItem_Status, FinancialStatementItem_Currency_ID, FinancialStatementItem_Transaction_Currency_ID, FinancialStatementItem_Transaction_CurrencyRate, " +
                "FinancialStatementItem_AmountBAC, FinancialStatementItem_Amount, FinancialStatementItem_TransactionCode, FinancialStatementItem_BookingDate, FinancialStatementItem_ValueDate, FinancialStatementItem_CreditDebitType, " +
                "FinancialStatementItem_CounterpartyName, FinancialStatementItem_CounterpartyAddress, FinancialStatementItem_ReferenceId, FinancialStatementItem_ReferenceIdType, FinancialStatementItem_ReferenceInformation, FinancialStatementItem_AdditionalReferenceInformation",
                account.Concat(new object[] { 300L, 1L, 301L, 1L, "71", 0L, 1L, 1L, 1m, 98m, 98m, "", booked, booked, 1L, "Holz AG", "", "", 0L, "", "" }).ToArray());
            // A column list with no values, so the query for related lines returns no rows.
            LoggedInPortal.Rows("WHERE FinancialStatementItem_Related_FinancialStatement_ID = 300", "FinancialStatementItem_ID");
            // The header of statement 300, dated on the booking day and drawn on bank account 5.
            LoggedInPortal.Rows("WHERE FinancialStatement_ID = 300", "FinancialStatement_ID, FinancialStatement_BOID, FinancialStatement_MessageId, FinancialStatement_Status, FinancialStatement_Date, FinancialStatement_BankAccount_ID",
                300L, 1L, "MSG-1", 0L, booked, 5L);
            // Invoice 7, cleared, and its payment 8 of the same amount, drawn on bank account 6.
            const string document = "PurchaseDocument_BOID, PurchaseDocument_ID, PurchaseDocument_Number, PurchaseDocument_Date, PurchaseDocument_BankAccount_ID, PurchaseDocument_Company_ID, " +
                "PurchaseDocument_CompanySite_ID, PurchaseDocument_Account_ID, PurchaseDocument_AccountContact_ID, PurchaseDocument_FinancialAccount_ID, PurchaseDocument_Project_ID, PurchaseDocument_Personnel_ID, " +
                "PurchaseDocument_Language_Dimension_ID, PurchaseDocument_DebtorRelationGuid, PurchaseDocument_RelationGuid, PurchaseDocument_Currency_ID, PurchaseDocument_CC_Currency_ID, PurchaseDocument_CurrencyRate, " +
                "PurchaseDocument_AmountTotal, PurchaseDocument_DateClearing, PurchaseDocument_Edit_Status_Dimension_ID, FinancialStatementItemRelationExists, PurchaseDocument_PaymentOrder_ID, " +
                "PurchaseDocument_CashDiscount_FinancialAccount_ID, PurchaseDocument_CashDiscount, PurchaseDocument_PaymentCondition_ID";
            // Invoice 7 (number R-7) on bank account 5, for account 500 and amount 98. It is
            // cleared on the booking date, has a closed edit status, and carries relation guid
            // "g7". The values follow the 26 columns of document in order.
            LoggedInPortal.Rows("WHERE PurchaseDocument_ID = 7", document,
                Constants.Purchase.Objects.Invoice.Id, 7L, "R-7", booked.AddDays(-30), 5L, 2L, 0L, 500L, 0L, 0L, 0L, 0L, 0L, "g7", "", 1L, 1L, 1m, 98m, booked, Constants.Purchase.Dimensions.EditStatusClosed.Id, "False", 0L, 0L, 0m, 30L);
            // Answers any query filtering on the payment object id. Payment Z-8 shares the
            // invoice's relation guid "g7" and its amount of 98, but is drawn on bank account 6,
            // the number the expected text names.
            LoggedInPortal.Rows("PurchaseDocument_BOID = " + Constants.Purchase.Objects.Payment.Id, document,
                Constants.Purchase.Objects.Payment.Id, 8L, "Z-8", booked.AddDays(-2), 6L, 2L, 0L, 500L, 0L, 0L, 0L, 0L, 0L, "g7", "", 1L, 1L, 1m, 98m, booked, Constants.Purchase.Dimensions.EditStatusClosed.Id, "False", 0L, 0L, 0m, 30L);

            // Statement 300 of object 1 is processed as a whole, and the result carries one entry
            // for each statement line.
            var result = ContainerFactory.GetItem<IFinancialStatementProcessor>().ProcessMessage(new ItemUniqueId(300, 1));

            // Single proves that the one line produced one result. Its text names the payment's
            // number and both bank accounts.
            Assert.Equal("Bank account 6 for Document Z-8 does not match transaction bank account 5", result.ItemResults.Single().Text);
        }
    }
}
