/*
 * Holds one sale row of a sales-target result table as a read-only record. The group and main
 * group are read from the row's dimension columns. The to-date target is supplied by the caller
 * and not read from the row.
 */
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
    public class SalesTargetData : ISalesTargetGroupable
    {
        public long MainGroupId { get; private set; }
        public long GroupId { get; private set; }
        public long SalesTargetItemId { get; private set; }
        public long ProductVariantId { get; private set; }
        public long PersonnelId { get; private set; }
        public decimal AmountTotal { get; private set; }
        public decimal AmountToDate { get; private set; }
        public decimal ActualAmount { get; private set; }

        /// <summary>
        /// `AmountTotal` is the target item's total, repeated on every sale row of that item.
        /// Aggregators that sum across rows must deduplicate it by `SalesTargetItemId`. The group
        /// comes from `Dimension_ID` and the main group from the parent column.
        /// </summary>
        public SalesTargetData(Table t, int rowNumber, decimal amountTargetToDate)
        {
            MainGroupId = t.GetValueAsInt64(rowNumber, "Dimension_Parent_Dimension_ID");
            GroupId = t.GetValueAsInt64(rowNumber, "Dimension_ID");
            ProductVariantId = t.GetValueAsInt64(rowNumber, "SalesTargetItemProduct_ProductVariant_ID");
            SalesTargetItemId = t.GetValueAsInt64(rowNumber, "SalesTargetItem_ID");
            AmountTotal = t.GetValueAsDecimal(rowNumber, "SalesTargetItem_AmountTotalCC");
            AmountToDate = amountTargetToDate;
            ActualAmount = t.GetValueAsDecimal(rowNumber, "Runtime_ActualAmount");
            PersonnelId = t.GetValueAsInt64(rowNumber, "SalesDocumentItem_Personnel_ID");
        }
    }
}
