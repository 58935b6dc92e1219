using System;
using System.Linq;
using System.Reflection;
using Nortavex.Business.ERP.SalesTargets.Aggregation;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// A sales target's calculation grid by employee, as SalesTarget fills it when the grid refreshes.
    /// </summary>
    public class SalesTargetTests
    {
        [Fact]
        public void OtherRowsOfAMainGroupSumTheSalesOfEveryEmployeeWithoutATargetInTheGroup()
        {
            var portal = Program.Join();
            // The client's start item before a portal item opens ("Other" is captioned by it).
            var start = portal.Application.StartItem;
            portal.Application.InitializedStartItem((BusinessItem)typeof(LoginItem).GetConstructors(BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).Single().Invoke(new object[] { portal.Application }));
            // Main group 500 with groups 501 and 502. Employee 11 has a target in 501 only.
            LoggedInPortal.Rows("FROM terpSalesTargetsItemsPersonnels", "SalesTargetItemPersonnel_Personnel_ID, SalesTargetItem_Group_Dimension_ID, Dimension_Parent_Dimension_ID, " +
                "SalesTargetItemPersonnel_AmountTotalCC, SalesTargetItemPersonnel_AmountMarCC",
                11L, 501L, 500L, 1200m, 100m);
            // Sales in March: employee 11 sold 100 in 501 and 20 in 502, employee 12 sold 30 in 502.
            LoggedInPortal.Rows("FROM terpSalesTargetsItemsProducts", "SalesTargetItemProduct_ProductVariant_ID, Dimension_ID, Dimension_Parent_Dimension_ID, SalesDocumentItem_Personnel_ID, " +
                "SalesTargetItem_ID, SalesTargetItem_AmountTotalCC, SalesTargetItem_AmountMarCC, Runtime_ActualAmount",
                71L, 501L, 500L, 11L, 1L, 1200m, 100m, 100m,
                72L, 502L, 500L, 11L, 2L, 0m, 0m, 20m,
                72L, 502L, 500L, 12L, 2L, 0m, 0m, 30m);
            var t = new Table();
            t.Columns.Add("Dimension_ID", DataTypeEnum.tLong);
            t.Columns.Add("Dimension_Parent_Dimension_ID", DataTypeEnum.tLong);
            t.Columns.Add("Runtime_Code", DataTypeEnum.tString);
            foreach (var column in new[] { "SalesTargetItem_AmountTotalCC", "AmountTargetToDate", "Amount", "PercentTotal", "PercentToDate" })
                t.Columns.Add(column, DataTypeEnum.tDecimal);

            try
            {
                new SalesTargetAggregatorByEmployee(portal).Aggregate(t, 1, 9, new DateTime(2026, 3, 1), new DateTime(2026, 3, 31), null);
            }
            finally
            {
                portal.Application.InitializedStartItem(start);
            }

            var rows = Enumerable.Range(0, t.RowCount).ToList();
            var other = rows.Single(r => t.GetValueAsInt64(r, "Dimension_ID") == -1);
            var otherMainGroup = rows.Single(r => t.GetValueAsInt64(r, "Dimension_Parent_Dimension_ID") == -1);
            var otherGroup = rows.Single(r => t.GetValueAsInt64(r, "Dimension_Parent_Dimension_ID") == t.GetValueAsInt64(otherMainGroup, "Dimension_ID"));
            // The 50 sold in 502, where nobody has a target, on every level of "Other".
            Assert.Equal(50m, t.GetValueAsDecimal(other, "Amount"));
            Assert.Equal(50m, t.GetValueAsDecimal(otherMainGroup, "Amount"));
            Assert.Equal(50m, t.GetValueAsDecimal(otherGroup, "Amount"));
        }
    }
}
