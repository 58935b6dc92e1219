/*
 * Builds the sales-target tree by employee in the table `t`: employees on level 1, their main
 * groups on level 2, groups on level 3, and one product line per sale under its group. Rows are
 * only appended, in this order: product lines, then levels 1, 2 and 3. Each row gets a
 * `Dimension_ID`, a caption, amounts and, below level 1, a `Dimension_Parent_Dimension_ID`.
 * Targets come from the personnel rows and actual amounts from the sale rows. One
 * `EmployeeAggregationStructure` supplies the fake ids that tie levels together. With
 * `includeOther`, sales whose employee has no target in their group form an extra "Other" branch
 * with zero targets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
    public class SalesTargetAggregatorByEmployee : SalesTargetAggregatorBase
    {
        public SalesTargetAggregatorByEmployee(Portal portal) : base(portal)
        {
        }

        /// <summary>
        /// The structure is built once and passed to every step, so product lines and level 2 and 3
        /// rows resolve the same fake ids for the same employee and group.
        /// </summary>
        protected override void AggregateInternal(Table t, bool includeOther)
        {
            EmployeeAggregationStructure aggregationStructure = new EmployeeAggregationStructure(AggregationData.Data, AggregationData.PersonnelData, AggregationData.IdProvider, includeOther);
            PrepareProductLines(t, AggregationData.Data, AggregationData.PersonnelData, AggregationData.IdProvider, aggregationStructure);
            CreatePersonnelNodesOnLevel1(t, AggregationData.Data, AggregationData.PersonnelData, includeOther);
            CreateMainGroupNodesOnLevel2(t, AggregationData.Data, AggregationData.PersonnelData, aggregationStructure, includeOther);
            CreateGroupNodesOnLevel3(t, AggregationData.Data, AggregationData.PersonnelData, aggregationStructure, includeOther);
        }

        /// <summary>
        /// Adds one row per distinct employee that has targets, keyed by the raw personnel id, plus
        /// one "Other" row when requested. For example, if employee 7 has targets of 100 in group
        /// 10 and 50 in group 11, and sales of 30 in group 10 and 20 in group 12, the row shows a
        /// total of 150 and an actual amount of 30.
        /// </summary>
        private void CreatePersonnelNodesOnLevel1(Table t, IEnumerable<SalesTargetData> data, IEnumerable<SalesTargetPersonnelData> personnelData, bool includeOther)
        {
            foreach (long personnelId in personnelData.Select(x => x.PersonnelId).Distinct())
            {
                t.Rows.Add(1);
                int dataRow = t.RowCount - 1;
                t.SetValue(dataRow, "Dimension_ID", personnelId);
                t.SetValue(dataRow, "Runtime_Code", Portal.Cache.GetItemTextMedium(personnelId));
                var persons = personnelData.Where(x => x.PersonnelId == personnelId);
                var amountTotal = persons.Select(x => x.AmountTotal).Sum();
                var amountToDate = persons.Select(x => x.AmountToDate).Sum();
                // Only sales in groups where this employee has a target count, which is why the 20
                // in group 12 in the example is left out.
                var actualAmount = data.Where(x => x.PersonnelId == personnelId && persons.Where(p => p.GroupId == x.GroupId).Any()).Select(x => x.ActualAmount).Sum();
                SetGroupNodeAmounts(t, dataRow, amountTotal, actualAmount, amountToDate, true);
            }
            if (!includeOther)
                return;
            // Sums every sale whose employee and group pair has no target row, across all
            // employees. Those are the sales that the employee rows leave out.
            var otherActualAmount = data.Where(x => !personnelData.Where(p => p.PersonnelId == x.PersonnelId && p.GroupId == x.GroupId).Any()).Select(x => x.ActualAmount).Sum();
            t.Rows.Add(1);
            int otherDataRow = t.RowCount - 1;
            // The "Other" root has the fixed id -1 and is written with zero target and to-date
            // amounts.
            t.SetValue(otherDataRow, "Dimension_ID", -1);
            t.SetValue(otherDataRow, "Runtime_Code", Portal.Application.StartItem.GetCaptionByKey("Other"));
            SetGroupNodeAmounts(t, otherDataRow, 0, otherActualAmount, 0, false);
        }

        /// <summary>
        /// Target rows are processed before sale rows, and the shared list drops any fake id
        /// already written. A main-group id reached first from a target row therefore keeps its
        /// target-based amounts, even if "Other" sales map to the same id.
        /// </summary>
        private void CreateMainGroupNodesOnLevel2(Table t, IEnumerable<SalesTargetData> data, IEnumerable<SalesTargetPersonnelData> personnelData, EmployeeAggregationStructure aggregationStructure, bool includeOther)
        {
            List<long> alreadyAddedMainGroupIds = new List<long>();
            foreach (var p in personnelData)
            {
                CreateMainGroupNode(t, alreadyAddedMainGroupIds, p, data, personnelData, aggregationStructure, true);
            }
            if (!includeOther)
                return;
            foreach (var p in data)
            {
                CreateMainGroupNode(t, alreadyAddedMainGroupIds, p, data, personnelData, aggregationStructure, false);
            }
        }

        /// <summary>
        /// Writes one main-group row unless the structure has no fake id for `target` or the id is
        /// already written. The row's parent is the employee id that the structure returns for
        /// `target`.
        /// </summary>
        private void CreateMainGroupNode(Table t, List<long> alreadyAddedMainGroupIds, ISalesTargetGroupable target, IEnumerable<SalesTargetData> data,
            IEnumerable<SalesTargetPersonnelData> personnelData, EmployeeAggregationStructure aggregationStructure, bool calculatePercent)
        {
            var mainGroupFakeId = aggregationStructure.GetMainGroupFakeId(target);
            if (!mainGroupFakeId.HasValue || alreadyAddedMainGroupIds.Contains(mainGroupFakeId.Value))
                return;

            alreadyAddedMainGroupIds.Add(mainGroupFakeId.Value);
            t.Rows.Add(1);
            int dataRow = t.RowCount - 1;
            t.SetValue(dataRow, "Dimension_ID", mainGroupFakeId.Value);
            t.SetValue(dataRow, "Runtime_Code", Portal.Cache.GetItemTextMedium(target.MainGroupId));
            t.SetValue(dataRow, "Dimension_Parent_Dimension_ID", aggregationStructure.GetPersonnelId(target));
            // For target rows only groups where this employee has a target feed the main group's actual
            // amount; "Other" rows take every sale in the main group whose employee has no target in
            // its group. This keeps level 2 in step with the level 1 filter.
            var aggregationGroupIds = personnelData.Where(x => x.MainGroupId == target.MainGroupId && x.PersonnelId == target.PersonnelId).Select(x => x.GroupId).ToHashSet();
            var aggregationData = calculatePercent
                ? data.Where(x => aggregationGroupIds.Contains(x.GroupId) && x.PersonnelId == target.PersonnelId)
                : data.Where(x => x.MainGroupId == target.MainGroupId && !personnelData.Any(p => p.PersonnelId == x.PersonnelId && p.GroupId == x.GroupId));
            // Target and to-date amounts are summed over every target row this employee has in the
            // main group. For example, groups 10 (100) and 11 (50) give 150.
            var aggregationPersonnelData = personnelData.Where(x => x.MainGroupId == target.MainGroupId && x.PersonnelId == target.PersonnelId);
            var mainGroupAmountTotal = aggregationPersonnelData.Select(x => x.AmountTotal).Sum();
            var mainGroupAmountToDate = aggregationPersonnelData.Select(x => x.AmountToDate).Sum();
            var mainGroupActualAmount = aggregationData.Select(x => x.ActualAmount).Sum();
            SetGroupNodeAmounts(t, dataRow, mainGroupAmountTotal, mainGroupActualAmount, mainGroupAmountToDate, calculatePercent);
        }

        /// <summary>
        /// Follows the same pattern as level 2: target rows come first, then sale rows only when
        /// "Other" is wanted, with duplicate group fake ids skipped.
        /// </summary>
        private void CreateGroupNodesOnLevel3(Table t, IEnumerable<SalesTargetData> data, IEnumerable<SalesTargetPersonnelData> personnelData, EmployeeAggregationStructure aggregationStructure, bool includeOther)
        {
            List<long> alreadyAddedGroupIds = new List<long>();
            foreach (var p in personnelData)
            {
                CreateGroupNode(t, alreadyAddedGroupIds, p, data, personnelData, aggregationStructure, true);
            }
            if (!includeOther)
                return;
            foreach (var p in data)
            {
                CreateGroupNode(t, alreadyAddedGroupIds, p, data, personnelData, aggregationStructure, false);
            }
        }

        private void CreateGroupNode(Table t, List<long> alreadyAddedGroupIds, ISalesTargetGroupable target, IEnumerable<SalesTargetData> data,
            IEnumerable<SalesTargetPersonnelData> personnelData, EmployeeAggregationStructure aggregationStructure, bool calculatePercent)
        {
            var groupFakeId = aggregationStructure.GetGroupFakeId(target);
            if (!groupFakeId.HasValue || alreadyAddedGroupIds.Contains(groupFakeId.Value))
                return;

            alreadyAddedGroupIds.Add(groupFakeId.Value);
            t.Rows.Add(1);
            int dataRow = t.RowCount - 1;
            t.SetValue(dataRow, "Dimension_ID", groupFakeId.Value);
            t.SetValue(dataRow, "Runtime_Code", Portal.Cache.GetItemTextMedium(target.GroupId));
            // The parent is the main-group fake id, which links this level 3 row to the level 2
            // row written earlier.
            t.SetValue(dataRow, "Dimension_Parent_Dimension_ID", aggregationStructure.GetMainGroupFakeId(target));
            // An "Other" group row takes the sales of every employee without a target in the group.
            var aggregationData = data.Where(x => x.GroupId == target.GroupId && (calculatePercent ? x.PersonnelId == target.PersonnelId : !personnelData.Any(p => p.PersonnelId == x.PersonnelId && p.GroupId == x.GroupId)));
            // The first target row for this employee and group is taken. When none matches, as for
            // a sale feeding an "Other" group, both target amounts fall back to 0.
            var aggregationPersonnelData = personnelData.Where(x => x.GroupId == target.GroupId && x.PersonnelId == target.PersonnelId).FirstOrDefault();
            var amountTotal = aggregationPersonnelData?.AmountTotal ?? 0;
            var amountToDate = aggregationPersonnelData?.AmountToDate ?? 0;
            var actualAmount = aggregationData.Select(x => x.ActualAmount).Sum();
            SetGroupNodeAmounts(t, dataRow, amountTotal, actualAmount, amountToDate, calculatePercent);
        }

        /// <summary>
        /// Adds one product line per sale row, each with a new id from `idProvider`, under the
        /// group fake id of that sale. Sale rows for which the structure returns no group fake id
        /// get no product line.
        /// </summary>
        private void PrepareProductLines(Table t, IEnumerable<SalesTargetData> data, IEnumerable<SalesTargetPersonnelData> personnelData,
            FakeIdProvider idProvider, EmployeeAggregationStructure aggregationStructure)
        {
            foreach (SalesTargetData target in data)
            {
                var groupFakeId = aggregationStructure.GetGroupFakeId(target);
                if (groupFakeId.HasValue)
                {
                    t.Rows.Add(1);
                    int dataRow = t.RowCount - 1;
                    SetProductNode(t, dataRow, idProvider.GetId(), groupFakeId.Value, target.ProductVariantId, target.ActualAmount);
                }
            }
        }
    }
}
