/*
 * Builds weekly liquidity planning series for one company by running inline SQL through the portal
 * and summing dated amounts into the caller's week intervals. Each public method collects
 * DocumentAmountForDateDTO rows (id, date, amount) from one or more private query helpers and
 * passes them to GetAmountByWeek, which totals the amounts whose date falls inside each week. The
 * due-amount and order forecasts then subtract series from each other by list position, so every
 * series must be built from the same Weeks list for the positions to match. The injected portal is
 * the only shared state, and results are not kept between calls.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Microsoft.VisualBasic;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;

namespace Nortavex.Business.Finance
{
    public class LiquidityPlanningCalculationService : ILiquidityPlanningCalculationService
    {
        /// <summary>
        /// Used for every query in this class; assigned once in the constructor.
        /// </summary>
        private readonly Portal portal;

		public LiquidityPlanningCalculationService(Portal portal)
		{
			this.portal = portal;
		}

		/// <summary>
		/// Sales side of the open-amount series: due sales invoices minus linked payments and
		/// credit notes, per week.
		/// </summary>
		public List<(DateTimeInterval DateInterval, decimal Amount)> GetDueDebtorAmountByWeek(LiquidityPlanningData liquidityPlanningData)
        {
			return GetDueDebtorCreditorAmountByWeek("Sales", Constants.Sales.Objects.Invoice.Id, Constants.Sales.Objects.Payment.Id, Constants.Sales.Objects.CreditNote.Id, liquidityPlanningData);
        }

		/// <summary>
		/// Purchase side of the same series, using the purchase invoice, payment and credit note
		/// object ids.
		/// </summary>
		public List<(DateTimeInterval DateInterval, decimal Amount)> GetDueCreditorAmountByWeek(LiquidityPlanningData liquidityPlanningData)
        {
			return GetDueDebtorCreditorAmountByWeek("Purchase", Constants.Purchase.Objects.Invoice.Id, Constants.Purchase.Objects.Payment.Id, Constants.Purchase.Objects.CreditNote.Id, liquidityPlanningData);
        }

        /// <summary>
        /// The prefix ("Sales" or "Purchase") is spliced into the table and column names. Invoices
        /// and credit notes are selected by due date, and payments by document date. For example, a
        /// week with invoices of 1000, payments of 300 and credit notes of 200 yields 500; the
        /// result can go negative when payments exceed invoices.
        /// </summary>
        private List<(DateTimeInterval WeekRange, decimal Amount)> GetDueDebtorCreditorAmountByWeek(string prefix, long invoiceBoid, long paymentBoid, long creditNoteBoid , LiquidityPlanningData liquidityPlanningData)
        {
            var invoices = GetSalesPurchaseDocumentAmount(prefix, invoiceBoid, liquidityPlanningData.CompanyId, liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil);
            // Payments are restricted to invoices found by the previous query, so invoices must be
            // loaded first; with no invoices this returns an empty list.
            var payments = GetPaymentsWithRelationInvoices(prefix, paymentBoid, liquidityPlanningData.CompanyId, invoices.Select(c => c.Id).ToList(), liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil);
            var creditNotes = GetSalesPurchaseDocumentAmount(prefix, creditNoteBoid, liquidityPlanningData.CompanyId, liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil);

            var invoiceAmountByWeeks = GetAmountByWeek(liquidityPlanningData.Weeks, invoices);
            var paymentAmountByWeeks = GetAmountByWeek(liquidityPlanningData.Weeks, payments);
            var creditNoteAmountByWeeks = GetAmountByWeek(liquidityPlanningData.Weeks, creditNotes);

            var result = new List<(DateTimeInterval WeekRange, decimal Amount)> ();

            // The loop runs over the invoice series count. The payment and credit note series have
            // the same length because all three come from the same Weeks list.
            for (var i = 0; i < invoiceAmountByWeeks.Count; i++)
            {
                var amount = (invoiceAmountByWeeks[i].Amount - paymentAmountByWeeks[i].Amount - creditNoteAmountByWeeks[i].Amount);
				result.Add((new DateTimeInterval(invoiceAmountByWeeks[i].WeekRange.Start, invoiceAmountByWeeks[i].WeekRange.End), amount));
            }

            return result;
        }


		/// <summary>
		/// Each opportunity project whose end date, shifted by the fulfillment and payment delay
		/// days, falls in [DateFrom, DateUntil) contributes the sum of its released,
		/// budget-relevant quotes, weighted by its probability. The doubled braces produce a
		/// literal brace-wrapped template token, which portal.ReplaceSQL receives together with the
		/// rest of the statement.
		/// </summary>
		public List<(DateTimeInterval DateInterval, decimal Amount)> GetForecastFromOpportunities(LiquidityPlanningData liquidityPlanningData)
        {
            var opportunities = portal
                .GetTableNoCacheUpdate(portal.ReplaceSQL($@"
SELECT Project_ID, Project_DateEnd, Project_BudgetProbability, Project_Currency_ID, Project_Company_ID, Project_CurrencyRate, Project_Input_CurrencyRate
FROM terpProjects
WHERE Project_BOID = {Constants.Projects.Objects.Opportunity.Id}
AND  DATEADD(day, {liquidityPlanningData.AvgFulfillmentDays + liquidityPlanningData.AvgDelayBetweenFulfillmentAndPaymentsDays} ,Project_DateEnd) >=  {BusinessProperty.GetTimeStamp(liquidityPlanningData.DateFrom, DateFormat.ShortDate)}
AND  DATEADD(day, {liquidityPlanningData.AvgFulfillmentDays + liquidityPlanningData.AvgDelayBetweenFulfillmentAndPaymentsDays} ,Project_DateEnd) < {BusinessProperty.GetTimeStamp(liquidityPlanningData.DateUntil, DateFormat.ShortDate)}
AND [{{SQLTemplate.Projects.WhereMember}}]", false, null));
            var docAmountForDate = new List<DocumentAmountForDateDTO> ();

			foreach (var opportunity in opportunities.GetTableRows())
            {
                // Runs one query per opportunity row, summing the base-currency totals of that
                // project's released quotes.
                var quoteAmount = Convert.ToDecimal(portal.GetSQLValue($@"
SELECT SUM(SalesDocument_AmountTotalBC)
FROM terpSalesDocuments
WHERE SalesDocument_Project_ID = {opportunity.AsInt64("Project_ID")}
AND SalesDocument_Edit_Status_Dimension_ID = {Constants.Sales.Dimensions.EditStatusReleased.Id}
AND SalesDocument_BOID = {Constants.Sales.Objects.Quote.Id}
AND SalesDocument_Offer_BudgetRelevant = 1"));

                // Converts the base-currency sum into the project currency using the project's
                // stored rates, then scales it by the probability percentage. For example, 10,000
                // at a probability of 40 gives 10,000 × 40 / 100 = 4,000.
                var quoteAmountInProjectCurrency = new OblaTec.BusinessSuite.Projects.ProjectCurrencyCalculator(opportunity.AsInt64("Project_Currency_ID"),
                        opportunity.AsInt64("Project_Company_ID"), opportunity.AsDecimal("Project_CurrencyRate"), opportunity.AsDecimal("Project_Input_CurrencyRate"))
                    .ConvertToProjectCurrency(quoteAmount, ContainerFactory.GetItem<ICurrencyCalculator>(null).BaseCurrency.Id) *
                    opportunity.AsInt32("Project_BudgetProbability") / 100.0m;

                // Uses the same day offset as the SQL filter, so each returned opportunity is
                // dated inside the queried range.
                var documentDateDue =
                    opportunity
                        .AsDateTime("Project_DateEnd")
                        .AddDays(liquidityPlanningData.AvgFulfillmentDays + liquidityPlanningData.AvgDelayBetweenFulfillmentAndPaymentsDays);

				docAmountForDate.Add(new DocumentAmountForDateDTO
				{
					Amount = quoteAmountInProjectCurrency,
					Date = documentDateDue
                });
			}

			var result = GetAmountByWeek(liquidityPlanningData.Weeks, docAmountForDate);

            return result;
        }

		/// <summary>
		/// Per week, the expected payment amount of open orders minus the invoices already created
		/// from those orders. For example, orders of 5000 and related invoices of 2000 in a week
		/// give a forecast of 3000.
		/// </summary>
		public List<(DateTimeInterval DateInterval, decimal Amount)> GetForecastFromOrdersInProgress(LiquidityPlanningData liquidityPlanningData)
		{
			var orders = GetSalesOrdersAmountByTargetDate(liquidityPlanningData.CompanyId, liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil, liquidityPlanningData.BufferDays);
			// Related invoices are dated by their own document date plus the buffer and net
			// payment days. An invoice can therefore land in a different week than the order it
			// came from.
			var orderInvoices = GetRelatedInvoice(orders.Select(c => c.Id).ToList(),
				liquidityPlanningData.CompanyId, liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil, liquidityPlanningData.BufferDays);

			var ordersAmountByWeeks = GetAmountByWeek(liquidityPlanningData.Weeks, orders);
			var orderInvoicesAmountByWeeks = GetAmountByWeek(liquidityPlanningData.Weeks, orderInvoices);

			var result = new List<(DateTimeInterval WeekRange, decimal Amount)>();
			for (var i = 0; i < ordersAmountByWeeks.Count; i++)
			{
				var forecast = ordersAmountByWeeks[i].Amount - orderInvoicesAmountByWeeks[i].Amount;
				result.Add((new DateTimeInterval(ordersAmountByWeeks[i].WeekRange.Start, ordersAmountByWeeks[i].WeekRange.End), forecast));
            }

			return result;
		}

		/// <summary>
		/// Inflows combine sales payments and refunds by due date with financial document items of
		/// sign -1 on liquid or bank accounts.
		/// </summary>
		public List<(DateTimeInterval DateInterval, decimal Amount)> GetOtherLiquidityInflow(LiquidityPlanningData liquidityPlanningData)
        {
			var salesDocuments = GetSalesPurchaseDocumentAmount("Sales", Constants.Sales.Objects.Payment.Id, liquidityPlanningData.CompanyId, liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil);
			salesDocuments.AddRange(GetSalesPurchaseDocumentAmount("Sales", Constants.Sales.Objects.Refund.Id, liquidityPlanningData.CompanyId, liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil));
            // Financial amounts arrive as absolute values, so the sign argument alone selects the
            // direction.
            salesDocuments.AddRange(GetFinancialDocumentAmount(-1, liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil,liquidityPlanningData.CompanyId, liquidityPlanningData.ChartOfAccountsId));

			return GetAmountByWeek(liquidityPlanningData.Weeks, salesDocuments);
        }

		/// <summary>
		/// Mirror of the inflow method: purchase payments and refunds plus financial items of sign
		/// 1.
		/// </summary>
		public List<(DateTimeInterval DateInterval, decimal Amount)> GetOtherLiquidityOutflow(LiquidityPlanningData liquidityPlanningData)
        {
			var purchaseDocuments = GetSalesPurchaseDocumentAmount("Purchase", Constants.Purchase.Objects.Payment.Id, liquidityPlanningData.CompanyId, liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil);
            purchaseDocuments.AddRange(GetSalesPurchaseDocumentAmount("Purchase", Constants.Purchase.Objects.Refund.Id, liquidityPlanningData.CompanyId, liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil));
			purchaseDocuments.AddRange(GetFinancialDocumentAmount(1, liquidityPlanningData.DateFrom, liquidityPlanningData.DateUntil, liquidityPlanningData.CompanyId, liquidityPlanningData.ChartOfAccountsId));
			return GetAmountByWeek(liquidityPlanningData.Weeks, purchaseDocuments);
        }

        /// <summary>
        /// Returns one entry per matching document item, so a document with several qualifying
        /// items appears several times under the same ID. The date filter includes dateUntil,
        /// unlike the other helpers, which exclude it. Items that belong to a financial transfer
        /// are excluded.
        /// </summary>
        private List<DocumentAmountForDateDTO> GetFinancialDocumentAmount(decimal signValue, DateTime dateFrom, DateTime dateUntil, long companyId,long chartOfAccountId)
        {
            var sql = $@"
SELECT
FinancialDocument_ID As ID,
ABS(FinancialDocumentItem_Amount) As AmountTotal,
FinancialDocument_Date As Date
FROM terpFinancialDocumentsItems
JOIN terpFinancialDocuments ON FinancialDocumentItem_FinancialDocument_ID = FinancialDocument_ID
JOIN terpFinancialAccountsStructures ON  FinancialDocumentItem_FinancialAccount_ID = FinancialAccountStructure_FinancialAccount_ID
JOIN terpFinancialAccountsClassifications ON FinancialAccountClassification_ID = FinancialAccountStructure_ID
JOIN terpFinancialAccounts ON FinancialDocumentItem_FinancialAccount_ID = FinancialAccount_ID
WHERE FinancialDocument_Status_Dimension_ID = {Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id}
AND FinancialDocument_Date >= {BusinessProperty.GetTimeStamp(dateFrom, DateFormat.ShortDate)}
AND FinancialDocument_Date <= {BusinessProperty.GetTimeStamp(dateUntil, DateFormat.ShortDate)}
AND FinancialDocument_Company_ID = {companyId}
AND (FinancialAccountClassification_LiquidAssets = 1 OR FinancialAccount_Special_Dimension_ID = {Constants.Finance.Dimensions.FinancialAccountFunctionBank.Id})
AND FinancialDocumentItem_Sign = {signValue}
AND FinancialDocument_FinancialTransfer_ID IS NULL
AND FinancialAccountStructure_AccountChart_Dimension_ID = {chartOfAccountId}";

            return GetDocumentAmountForDateDTOs(sql);
        }

		/// <summary>
		/// Selects released, non-closed documents of one object type whose due date lies in
		/// [dateFrom, dateUntil).
		/// </summary>
		private List<DocumentAmountForDateDTO> GetSalesPurchaseDocumentAmount(string prefix, long boid, long companyId, DateTime dateFrom, DateTime dateUntil)
		{
			var sql = $@"
SELECT
{prefix}Document_ID As ID,
{prefix}Document_DateDue As Date,
{prefix}Document_AmountTotal As  AmountTotal
From terp{prefix}Documents 
WHERE {prefix}Document_BOID = {boid}
AND {prefix}Document_Company_ID = {companyId}
AND {prefix}Document_DateDue >=  {BusinessProperty.GetTimeStamp(dateFrom, DateFormat.ShortDate)}
AND {prefix}Document_DateDue <  {BusinessProperty.GetTimeStamp(dateUntil, DateFormat.ShortDate)}";

            // The "Purchase" prefix uses the purchase status constants; every other prefix uses
            // the sales constants.
            if (prefix == "Purchase")
            {
                sql += $@"AND {prefix}Document_Edit_Status_Dimension_ID = {Constants.Purchase.Dimensions.EditStatusReleased.Id}
                          AND {prefix}Document_Status_Dimension_ID <> {Constants.Purchase.Dimensions.DocumentStatusClosed.Id}";
            }
            else
            {
                sql += $@"AND {prefix}Document_Edit_Status_Dimension_ID = {Constants.Sales.Dimensions.EditStatusReleased.Id}
                          AND {prefix}Document_Status_Dimension_ID <> {Constants.Sales.Dimensions.DocumentStatusClosed.Id}";
            }
			
			return GetDocumentAmountForDateDTOs(sql);
		}

		/// <summary>
		/// Dates each released, open sales order at its expected payment day: target delivery date
		/// plus bufferDays plus the payment condition's net days. For example, delivery on the 1st
		/// with 5 buffer days and 30 net days gives the 6th of the following month. The inner join
		/// drops orders without a payment condition.
		/// </summary>
		private List<DocumentAmountForDateDTO> GetSalesOrdersAmountByTargetDate(long companyId, DateTime dateFrom, DateTime dateUntil, int bufferDays)
		{
			var sql = $@"
SELECT
SalesDocument_ID As ID,
DATEADD (day, {bufferDays} + pc.PaymentCondition_DaysNet, SalesDocument_TargetDeliveryDate) As Date,
SalesDocument_AmountTotal As AmountTotal
From terpSalesDocuments
JOIN terpPaymentConditions pc ON SalesDocument_PaymentCondition_ID = pc.PaymentCondition_ID
WHERE SalesDocument_BOID = {Constants.Sales.Objects.Order.Id}
AND SalesDocument_Company_ID = {companyId}
AND DATEADD (day, {bufferDays} + pc.PaymentCondition_DaysNet, SalesDocument_TargetDeliveryDate) >=  {BusinessProperty.GetTimeStamp(dateFrom, DateFormat.ShortDate)}
AND DATEADD (day, {bufferDays} + pc.PaymentCondition_DaysNet, SalesDocument_TargetDeliveryDate) <  {BusinessProperty.GetTimeStamp(dateUntil, DateFormat.ShortDate)}
AND SalesDocument_Edit_Status_Dimension_ID = {Constants.Sales.Dimensions.EditStatusReleased.Id}
AND SalesDocument_Status_Dimension_ID <> {Constants.Sales.Dimensions.DocumentStatusClosed.Id}";

			return GetDocumentAmountForDateDTOs(sql);
		}

		/// <summary>
		/// A payment qualifies when its debtor relation GUID is non-empty and matches that of one
		/// of the given invoices of the right type. A payment matching several invoices is still
		/// returned only once.
		/// </summary>
		private List<DocumentAmountForDateDTO> GetPaymentsWithRelationInvoices(string prefix, long paymentBoid, long companyId, List<long> invoiceIds, DateTime dateFrom, DateTime dateUntil)
        {
            // Returning early avoids emitting an empty IN () list, which SQL rejects.
            if (invoiceIds.Count == 0)
            {
                return new List<DocumentAmountForDateDTO>();
            }
            var sql = $@"
SELECT
{prefix}Document_ID As ID,
{prefix}Document_Date As Date,
{prefix}Document_AmountTotal As AmountTotal 
From terp{prefix}Documents payments
WHERE {prefix}Document_BOID = {paymentBoid}
AND {prefix}Document_Company_ID = {companyId}
AND {prefix}Document_Date >= {BusinessProperty.GetTimeStamp(dateFrom, DateFormat.ShortDate)}
AND {prefix}Document_Date < {BusinessProperty.GetTimeStamp(dateUntil, DateFormat.ShortDate)}
AND {prefix}Document_Edit_Status_Dimension_ID = {Constants.Sales.Dimensions.EditStatusReleased.Id}
AND EXISTS (
    SELECT 1
    FROM terp{prefix}Documents invoices
    WHERE (invoices.{prefix}Document_DebtorRelationGuid = payments.{prefix}Document_DebtorRelationGuid
    AND invoices.{prefix}Document_ID IN ({string.Join(", ", invoiceIds)})
    AND invoices.{prefix}Document_DebtorRelationGuid <> '' ";
            if (prefix == "Purchase")
            {
                sql += $@" AND invoices.{prefix}Document_BOID = {Constants.Purchase.Objects.Invoice.Id}))";
            }
            else
            {
                sql += $@" AND invoices.{prefix}Document_BOID = {Constants.Sales.Objects.Invoice.Id}))";
            }

			return GetDocumentAmountForDateDTOs(sql);
        }

        /// <summary>
        /// First loads the ids of due sales invoices in the range. It then keeps those invoices
        /// that contain at least one item whose source order item belongs to one of the given
        /// orders.
        /// </summary>
        private List<DocumentAmountForDateDTO> GetRelatedInvoice(List<long> salesOrderIds, long companyId, DateTime dateFrom, DateTime dateUntil, int bufferDays)
        {
            var salesInvoiceIds = GetSalesPurchaseDocumentAmount("Sales", Constants.Sales.Objects.Invoice.Id, companyId, dateFrom, dateUntil)
				.Select(c => c.Id).ToList();

            // Either empty id list would produce an empty IN () clause, so the method returns no
            // rows instead.
            if (salesOrderIds.Count == 0 || salesInvoiceIds.Count == 0)
            {
                return new List<DocumentAmountForDateDTO>();
            }

            var sql = $@"
SELECT SalesDocument_ID As ID,
DATEADD (day, {bufferDays} + pc.PaymentCondition_DaysNet, SalesDocument_Date) AS Date,
SalesDocument_AmountTotal As AmountTotal
FROM terpSalesDocuments invoices
LEFT JOIN terpPaymentConditions pc ON pc.PaymentCondition_ID = SalesDocument_PaymentCondition_ID
WHERE SalesDocument_BOID = {Constants.Sales.Objects.Invoice.Id} AND
EXISTS (
SELECT 1 FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SourceOrder_SalesDocumentItem_ID IN (
SELECT SalesDocumentItem_ID FROM terpSalesDocumentsItems WHERE SalesDocumentItem_SalesDocument_ID IN ({string.Join(", ", salesOrderIds)})
)
AND SalesDocumentItem_SalesDocument_ID = invoices.SalesDocument_ID
)
AND SalesDocument_ID  IN ({string.Join(", ", salesInvoiceIds)})";

			return GetDocumentAmountForDateDTOs(sql);
        }

		/// <summary>
		/// Returns exactly one entry per week, in input order. Both boundaries are inclusive. Weeks
		/// with no dates sum to 0, and dates outside every week are dropped. Each week scans the
		/// whole list.
		/// </summary>
		private List<(DateTimeInterval WeekRange, decimal Amount)> GetAmountByWeek(List<DateTimeInterval> weekRanges, List<DocumentAmountForDateDTO> amountOfDate)
		{
			var result = new List<(DateTimeInterval WeekRange, decimal Amount)>();

			foreach (var week in weekRanges)
			{
				var totalInWeek = amountOfDate.Where(c => c.Date >= week.Start && c.Date <= week.End).Sum(c => c.Amount);
				result.Add((new DateTimeInterval(week.Start, week.End), totalInWeek));
			}

			return result;
		}

		/// <summary>
		/// The SQL passed in must expose the aliases ID, Date and AmountTotal, which every query in
		/// this class supplies.
		/// </summary>
		private List<DocumentAmountForDateDTO> GetDocumentAmountForDateDTOs(string sql)
        {
			var data = portal.GetTableNoCacheUpdate(sql);

            return data.GetTableRows().Select(c => new DocumentAmountForDateDTO()
            {
                Id = c.AsInt64("ID"),
                Date = c.AsDateTime("Date"),
                Amount = c.AsDecimal("AmountTotal")
            }).ToList();
        }

		/// <summary>
		/// Carries one dated amount from any query so that all sources can share GetAmountByWeek.
		/// </summary>
		private class DocumentAmountForDateDTO
		{
			public long Id { get; set; }
			public DateTime Date { get; set; }
			public decimal Amount { get; set; }
		}
	}
}
