/*
 * Base class for sales target aggregators. Aggregate first loads data through
 * AggregationDataLoader into the shared AggregationData field, then calls the subclass's
 * AggregateInternal to fill the output table. Other nodes are included only when no personnel
 * filter is given. The helper methods write the amount and percent columns of group rows and the
 * identifying columns of product rows.
 */
namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
	using OblaTec.BW2Browser;
	using OblaTec.BW2Browser.Tools;
	using System;

    public abstract class SalesTargetAggregatorBase
    {
		protected AggregationData AggregationData;
		protected Portal Portal;

        public SalesTargetAggregatorBase(Portal portal)
        {
			Portal = portal;
        }

        protected void LoadData(long companyId, long salesTargetId, DateTime filterDateFrom, DateTime filterDateTo, long? filterPersonnel)
        {
			var dl = new AggregationDataLoader(Portal);
			AggregationData = dl.Load(companyId, salesTargetId, filterDateFrom, filterDateTo, filterPersonnel);
        }

		public void Aggregate(Table t, long companyId, long salesTargetId, DateTime filterDateFrom, DateTime filterDateTo, long? filterPersonnel)
        {
			LoadData(companyId, salesTargetId, filterDateFrom, filterDateTo, filterPersonnel);

			AggregateInternal(t, filterPersonnel == null);
		}

		protected abstract void AggregateInternal(Table t, bool includeOther);

		protected void SetGroupNodeAmounts(Table t, int rowNumber, decimal totalAmount, decimal actualAmount, decimal amountToDate, bool calculatePercent = true)
		{
			t.SetValue(rowNumber, "SalesTargetItem_AmountTotalCC", totalAmount);
			t.SetValue(rowNumber, "AmountTargetToDate", amountToDate);
			t.SetValue(rowNumber, "Amount", actualAmount);
			// Each percent is actual divided by target, times 100, and a zero target reports 100;
			// for example, actual 50 against target 200 gives 25. With calculatePercent false,
			// both percents are 0.
			t.SetValue(rowNumber, "PercentTotal", calculatePercent ? totalAmount == 0 ? 100M : actualAmount / totalAmount * 100M : 0);
			t.SetValue(rowNumber, "PercentToDate", calculatePercent ? amountToDate == 0 ? 100M : actualAmount / amountToDate * 100M : 0);
		}

		protected void SetProductNode(Table t, int rowNumber, long fakeId, long parentId, long productVariantId, decimal actualAmount)
		{
			// The fake id and parent id go into the dimension columns so the product row nests
			// under its group node; its target columns are cleared, leaving only the actual
			// amount.
			t.SetValue(rowNumber, "Dimension_ID", fakeId);
			t.SetValue(rowNumber, "Dimension_Parent_Dimension_ID", parentId);
			t.SetValue(rowNumber, "Runtime_Code", Portal.Cache.GetItemTextMedium(productVariantId));
			t.SetValue(rowNumber, "SalesTargetItem_AmountTotalCC", null);
			t.SetValue(rowNumber, "AmountTargetToDate", null);
			t.SetValue(rowNumber, "Amount", actualAmount);
		}
	}
}
