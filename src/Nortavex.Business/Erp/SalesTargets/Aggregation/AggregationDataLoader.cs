/*
 * Loads two result sets for one sales target through the portal in a single call: the target rows
 * with their actual sales, and the per-personnel target rows. Actual amounts come from the
 * company's invoices and credit notes within the filter dates, leaving out deleted, in-process and
 * checking documents. Credit notes are subtracted, and the totals are summed per product variant
 * and personnel and joined to the target's products. Each row also gets a target-to-date amount,
 * which is the sum of its monthly target columns for months inside the filter period. Personnel
 * rows take fake ids from a provider that starts at zero, and that provider is handed on with the
 * result.
 */
namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Tools;
    using System;
    using System.Collections.Generic;
    using Nortavex.Utils;    

    public class AggregationDataLoader
    {
        private readonly Portal portal;

        public AggregationDataLoader(Portal portal)
        {
            this.portal = portal;
        }

        public AggregationData Load(long companyId, long salesTargetId, DateTime filterDateFrom, DateTime filterDateTo, long? filterPersonnel)
        {
            // This document filter is reused inside the actual-amount subquery. Besides the user's
            // date range, it caps document dates at the server's current date, so future-dated
            // documents never count. Both filter dates are cut to midnight before formatting.
            string sqlDocumentsTemplate = String.Format(@" SalesDocument_BOID IN ({0}, {1})
            AND SalesDocument_Edit_Status_Dimension_ID NOT IN ({2}, {3}, {4})
            AND SalesDocument_Company_ID = {5}
            AND SalesDocument_Date <= GETDATE()
            AND SalesDocument_Date >= {6}
            AND SalesDocument_Date <= {7}",
                    Constants.Sales.Objects.Invoice.Id,
                    Constants.Sales.Objects.CreditNote.Id,
                    Constants.Sales.Dimensions.EditStatusDeleted.Id,
                    Constants.Sales.Dimensions.EditStatusInProcess.Id,
                    Constants.Sales.Dimensions.EditStatusChecking.Id,
                    companyId,
                    CDBstr(filterDateFrom.Date),
                    CDBstr(filterDateTo.Date)
            );
            // With a personnel filter, only that person's document items are counted; the
            // personnel query below gets the same filter.
            if (filterPersonnel != null)
            {
                sqlDocumentsTemplate += String.Format("AND SalesDocumentItem_Personnel_ID = {0}", filterPersonnel.Value);
            }

            // The full outer join keeps target items that have no products; their product variant
            // is null, so they get no actual amount. The left join keeps products without sales. A
            // product sold by several people yields one row per person. Invoices add and credit
            // notes subtract, so an invoice of 500 and a credit note of 120 for one variant and
            // person give an ActualAmount of 380.
            var sqlSelectData = String.Format(@"SELECT SalesTargetItemProduct_ProductVariant_ID,
         Dimension_ID,
         Dimension_Parent_Dimension_ID,
         tActualAmounts.SalesDocumentItem_Personnel_ID,
         SalesTargetItem_ID,
         SalesTargetItem_AmountTotalCC,
         [SalesTargetItem_AmountJanCC],
         [SalesTargetItem_AmountFebCC],
         [SalesTargetItem_AmountMarCC],
         [SalesTargetItem_AmountAprCC],
         [SalesTargetItem_AmountMayCC],
         [SalesTargetItem_AmountJunCC],
         [SalesTargetItem_AmountJulCC],
         [SalesTargetItem_AmountAugCC],
         [SalesTargetItem_AmountSepCC],
         [SalesTargetItem_AmountOctCC],
         [SalesTargetItem_AmountNovCC],
         [SalesTargetItem_AmountDecCC],
         tActualAmounts.ActualAmount AS Runtime_ActualAmount
FROM terpSalesTargetsItemsProducts FULL OUTER
JOIN terpSalesTargetsItems
    ON SalesTargetItemProduct_SalesTargetItem_ID = SalesTargetItem_ID
INNER JOIN terpSalesTargets
    ON SalesTargetItem_SalesTarget_ID = SalesTarget_ID
INNER JOIN terpDimensions
    ON SalesTargetItem_Group_Dimension_ID = Dimension_ID
LEFT JOIN 
    (SELECT SalesDocumentItem_ProductVariant_ID,
         SUM(
        CASE
        WHEN SalesDocument_Boid = {0} THEN
        SalesDocumentItem_AmountCC
        ELSE -SalesDocumentItem_AmountCC
        END ) AS ActualAmount, SalesDocumentItem_Personnel_ID
    FROM terpSalesDocumentsItems
    INNER JOIN terpSalesDocuments
        ON SalesDocument_ID = SalesDocumentItem_SalesDocument_ID
    WHERE ({1})
    GROUP BY  SalesDocumentItem_ProductVariant_ID, SalesDocumentItem_Personnel_ID ) tActualAmounts
    ON SalesDocumentItem_ProductVariant_ID = SalesTargetItemProduct_ProductVariant_ID
WHERE SalesTarget_ID = {2}",
            Constants.Sales.Objects.Invoice.Id,
            sqlDocumentsTemplate,
            salesTargetId);

            // Returns the personnel targets of every item in the sales target, with the item's
            // group and that group's parent dimension attached for grouping.
            var sqlPersonnel = String.Format(@"SELECT terpSalesTargetsItemsPersonnels.*, SalesTargetItem_Group_Dimension_ID, Dimension_Parent_Dimension_ID FROM terpSalesTargetsItemsPersonnels
INNER JOIN terpSalesTargetsItems ON SalesTargetItemPersonnel_SalesTargetItem_ID = SalesTargetItem_ID
INNER JOIN terpDimensions ON SalesTargetItem_Group_Dimension_ID = Dimension_ID
WHERE SalesTargetItem_SalesTarget_ID = {0}",
            salesTargetId);

            if(filterPersonnel != null)
            {
                sqlPersonnel += string.Format(" AND SalesTargetItemPersonnel_Personnel_ID = {0}", filterPersonnel.Value);
            }

            // The code reads tables[0] as the data query and tables[1] as the personnel query,
            // matching the order in which they are passed.
            var tables = portal.GetTablesNoCacheUpdate(
                sqlSelectData,
                sqlPersonnel
            );

            // The provider starts at 0, so the first id handed out is 1. Only personnel rows take
            // ids here, and the same provider goes into the result so later structures continue
            // the sequence without clashing.
            var idProvider = new FakeIdProvider(0);

            var data = LoadData(tables[0], filterDateFrom, filterDateTo);
            var personnelData = LoadPersonnelData(tables[1], filterDateFrom, filterDateTo, idProvider);

            var result = new AggregationData(personnelData, data, idProvider);

            return result;
        }

        private IEnumerable<SalesTargetPersonnelData> LoadPersonnelData(Table tb, DateTime dateFrom, DateTime dateTo, FakeIdProvider idProvider)
        {
            var result = new List<SalesTargetPersonnelData>();
            for (int i = 0; i < tb.RowCount; i++)
            {
                result.Add(new SalesTargetPersonnelData(tb, i, 
                    CalculateAmountTargetToDate(tb, i, "SalesTargetItemPersonnel_Amount", dateFrom, dateTo), idProvider.GetId()));
            }
            return result;
        }

        private IEnumerable<SalesTargetData> LoadData(Table tb, DateTime dateFrom, DateTime dateTo)
        {
            var result = new List<SalesTargetData>(tb.RowCount);
            for (int i = 0; i < tb.RowCount; i++)
            {
                result.Add(new SalesTargetData(tb, i, 
                    CalculateAmountTargetToDate(tb, i, "SalesTargetItem_Amount", dateFrom, dateTo)
                    ));
            }
            return result;
        }

        /// <summary>
        /// Sums the row's columns named prefix + MonthShort name + "CC" for each month that
        /// MonthHelper.IsMonthInPeriod accepts for the range. For example, if only Jan to Mar
        /// qualify, the prefix "SalesTargetItem_Amount" gives SalesTargetItem_AmountJanCC +
        /// SalesTargetItem_AmountFebCC + SalesTargetItem_AmountMarCC. If no month qualifies, the
        /// result is 0.
        /// </summary>
        private decimal CalculateAmountTargetToDate(Table t, int rowNumber, string columnPrefix, DateTime dateFrom, DateTime dateTo)
        {
            decimal amount = 0;

            foreach (MonthShort monthVal in (MonthShort[])Enum.GetValues(typeof(MonthShort)))
            {
                if (MonthHelper.IsMonthInPeriod((int)monthVal, dateFrom, dateTo))
                {
                    amount += t.GetValueAsDecimal(rowNumber, columnPrefix + Enum.GetName(typeof(MonthShort), monthVal) + "CC");
                }                
            }

            return amount;
        }

        /// <summary>
        /// Formats the date as an ODBC timestamp escape literal for embedding in the SQL text.
        /// Callers pass .Date, so the time part is 00:00:00.
        /// </summary>
        private string CDBstr(DateTime date)
        {
            return "{ ts '" + date.ToString("yyyy-MM-dd HH:mm:ss") + "'}";
        }
    }
}
