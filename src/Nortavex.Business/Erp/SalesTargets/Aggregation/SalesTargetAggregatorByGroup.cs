/*
 * Builds the sales-target tree by group in the table `t`: main groups on level 1 and groups on
 * level 2, both keyed by raw ids, then employee rows on level 3, then product lines. Product lines
 * are appended first, then levels 3, 1 and 2. An `OtherNodeAggregationData` decides which employee
 * and group pairs fall under a per-group "Other" node. The same instance is shared by product
 * lines and level 3, so their ids agree. Level 1 and 2 targets are deduplicated per target item,
 * because every sale row repeats its item's totals.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.ERP.SalesTargets.Aggregation
{
    public class SalesTargetAggregatorByGroup : SalesTargetAggregatorBase
    {
        public SalesTargetAggregatorByGroup(Portal portal) : base(portal)
        {
        }

        protected override void AggregateInternal(Table t, bool includeOther)
        {
            OtherNodeAggregationData otherNodes = new OtherNodeAggregationData(AggregationData.Data, AggregationData.PersonnelData, AggregationData.IdProvider);
            PrepareProductLines(t, AggregationData.Data, AggregationData.PersonnelData, AggregationData.IdProvider, otherNodes, includeOther);
            CreatePersonnelNodesOnLevel3(t, AggregationData.Data, AggregationData.PersonnelData, otherNodes, includeOther);
            CreateMainGroupNodesOnLevel1(t, AggregationData.Data);
            CreateGroupNodesOnLevel2(t, AggregationData.Data);
        }

        /// <summary>
        /// Adds one level 3 row per personnel target row. The row is keyed by that row's `FakeId`,
        /// so the same employee can appear under several groups. Its actual amount is this
        /// employee's sales in this group.
        /// </summary>
        private void CreatePersonnelNodesOnLevel3(Table t, IEnumerable<SalesTargetData> data, IEnumerable<SalesTargetPersonnelData> personnelData, OtherNodeAggregationData otherNodes, bool includeOther)
        {
            foreach (var person in personnelData)
            {
                t.Rows.Add(1);
                int dataRow = t.RowCount - 1;
                t.SetValue(dataRow, "Dimension_ID", person.FakeId);
                t.SetValue(dataRow, "Dimension_Parent_Dimension_ID", person.GroupId);
                t.SetValue(dataRow, "Runtime_Code", Portal.Cache.GetItemTextMedium(person.PersonnelId));
                var amountTotal = person.AmountTotal;
                var amountToDate = person.AmountToDate;
                var actualAmount = data.Where(x => x.GroupId == person.GroupId && x.PersonnelId == person.PersonnelId).Select(x => x.ActualAmount).Sum();
                SetGroupNodeAmounts(t, dataRow, amountTotal, actualAmount, amountToDate, true);
            }
            if (!includeOther)
                return;

            // Only "Other" nodes that hold at least one employee get a row. The row shows zero
            // targets and the sales of those employees in the node's group.
            foreach (var otherNode in otherNodes.GetOtherNodes().Where(x => x.GetPersonnel().Any()))
            {
                t.Rows.Add(1);
                int dataRow = t.RowCount - 1;
                t.SetValue(dataRow, "Dimension_ID", otherNode.FakeId);
                t.SetValue(dataRow, "Dimension_Parent_Dimension_ID", otherNode.GroupId);
                t.SetValue(dataRow, "Runtime_Code", Portal.Application.StartItem.GetCaptionByKey("Other"));
                var amountTotal = 0M;
                var amountToDate = 0M;
                var actualAmount = data.Where(x => x.GroupId == otherNode.GroupId && otherNode.GetPersonnel().Contains(x.PersonnelId)).Select(x => x.ActualAmount).Sum();
                SetGroupNodeAmounts(t, dataRow, amountTotal, actualAmount, amountToDate, false);
            }
        }

        /// <summary>
        /// Adds one row per distinct main group found in the sale rows. Targets are summed once per
        /// target item: pairs are made distinct by item id and amount, so item 5 with a total of
        /// 200 on three sale rows adds 200, not 600. Actual amounts sum every sale row.
        /// </summary>
        private void CreateMainGroupNodesOnLevel1(Table t, IEnumerable<SalesTargetData> data)
        {
            foreach (long mainGroupId in data.Select(x => x.MainGroupId).Distinct())
            {
                t.Rows.Add(1);
                int dataRow = t.RowCount - 1;
                t.SetValue(dataRow, "Dimension_ID", mainGroupId);
                t.SetValue(dataRow, "Runtime_Code", Portal.Cache.GetItemTextMedium(mainGroupId));
                var amountTotal = data
                    .Where(x => x.MainGroupId == mainGroupId)
                    .Select(x => new { x.SalesTargetItemId, x.AmountTotal })
                    .Distinct()
                    .Select(x => x.AmountTotal)
                    .Sum();
                var amountToDate = data.Where(x => x.MainGroupId == mainGroupId)
                    .Select(x => new { x.SalesTargetItemId, x.AmountToDate })
                    .Distinct()
                    .Select(x => x.AmountToDate)
                    .Sum();
                var actualAmount = data.Where(x => x.MainGroupId == mainGroupId).Select(x => x.ActualAmount).Sum();
                SetGroupNodeAmounts(t, dataRow, amountTotal, actualAmount, amountToDate, true);
            }
        }

        private void CreateGroupNodesOnLevel2(Table t, IEnumerable<SalesTargetData> data)
        {
            foreach (long groupId in data.Select(x => x.GroupId).Distinct())
            {
                t.Rows.Add(1);
                int dataRow = t.RowCount - 1;
                t.SetValue(dataRow, "Dimension_ID", groupId);
                // The parent main group is read from the first sale row of the group.
                t.SetValue(dataRow, "Dimension_Parent_Dimension_ID", data.Where(x => x.GroupId == groupId).First().MainGroupId);
                t.SetValue(dataRow, "Runtime_Code", Portal.Cache.GetItemTextMedium(groupId));
                var amountTotal = data
                    .Where(x => x.GroupId == groupId)
                    .Select(x => new { x.SalesTargetItemId, x.AmountTotal })
                    .Distinct()
                    .Select(x => x.AmountTotal)
                    .Sum();
                var amountToDate = data.Where(x => x.GroupId == groupId)
                    .Select(x => new { x.SalesTargetItemId, x.AmountToDate })
                    .Distinct()
                    .Select(x => x.AmountToDate)
                    .Sum();
                var actualAmount = data.Where(x => x.GroupId == groupId).Select(x => x.ActualAmount).Sum();
                SetGroupNodeAmounts(t, dataRow, amountTotal, actualAmount, amountToDate, true);
            }
        }

        /// <summary>
        /// Places each sale's product line under either the group's "Other" node id or the `FakeId`
        /// of the matching personnel target row.
        /// </summary>
        private void PrepareProductLines(Table t, IEnumerable<SalesTargetData> data, IEnumerable<SalesTargetPersonnelData> personnelData,
            FakeIdProvider idProvider, OtherNodeAggregationData otherNodes, bool includeOther)
        {
            foreach (SalesTargetData target in data)
            {
                long groupId = 0;
                if (otherNodes.IsPersonnelInOtherGroupNode(target.PersonnelId, target.GroupId))
                {
                    // When "Other" is excluded, sales of employees in an "Other" node get no
                    // product line at all.
                    if (!includeOther)
                        continue;
                    groupId = otherNodes.GetOtherNodeIdInGroup(target.GroupId);
                }
                else
                {
                    // `Single` requires exactly one target row for this group and employee. If
                    // there are none or several, it throws `InvalidOperationException`.
                    groupId = personnelData.Where(x => x.GroupId == target.GroupId && x.PersonnelId == target.PersonnelId).Single().FakeId;
                }
                t.Rows.Add(1);
                int dataRow = t.RowCount - 1;
                SetProductNode(t, dataRow, idProvider.GetId(), groupId, target.ProductVariantId, target.ActualAmount);
            }
        }
    }
}
