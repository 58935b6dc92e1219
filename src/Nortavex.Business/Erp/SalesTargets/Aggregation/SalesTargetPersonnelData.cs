/*
 * Holds one employee's target in one group as a record read from a table row. The to-date amount
 * and the fake id are supplied by the caller.
 */
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
    public class SalesTargetPersonnelData : ISalesTargetGroupable
    {
        public long MainGroupId { get; private set; }
        public long GroupId { get; private set; }
        /// <summary>
        /// Unlike the other properties, `FakeId` has a public setter. The group aggregator uses it
        /// as the level 3 row id and as the parent of product lines.
        /// </summary>
        public long FakeId { get; set; }
        public long PersonnelId { get; private set; }
        public decimal AmountTotal { get; private set; }
        public decimal AmountToDate { get; private set; }

        public SalesTargetPersonnelData(Table t, int rowNumber, decimal amountTargetToDate, long fakeId)
        {
            GroupId = t.GetValueAsInt64(rowNumber, "SalesTargetItem_Group_Dimension_ID");
            AmountTotal = t.GetValueAsDecimal(rowNumber, "SalesTargetItemPersonnel_AmountTotalCC");
            AmountToDate = amountTargetToDate;
            PersonnelId = t.GetValueAsInt64(rowNumber, "SalesTargetItemPersonnel_Personnel_ID");
            MainGroupId = t.GetValueAsInt64(rowNumber, "Dimension_Parent_Dimension_ID");
            FakeId = fakeId;
        }
    }
}
