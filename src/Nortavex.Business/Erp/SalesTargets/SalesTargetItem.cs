/*
 * Business object for one item of a sales target, holding a group dimension, twelve monthly target
 * amounts and a total. When created under a sales target, it copies the parent id, the target's
 * date range and the company currency into runtime properties; layout then locks the month fields
 * and zeroes empty months in that range. Month amounts are refreshed from
 * SalesTargetItemBalanceCalculator on request, on completion and on server events for personnel
 * rows, and completion requires their sum to equal the total. A new-item request in the TGItems
 * grid becomes a product picker that creates SalesTargetItemProduct children.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Products;
using Nortavex;
using Nortavex.Business.ERP.SalesTargets;
using Nortavex.Utils;
using System;
using System.Linq;

namespace Nortavex.Business.ERP.SalesTargets
{
    public class SalesTargetItem : BusinessSuiteBase
    {
        /// <summary>
        /// This is the parent sales target's range, set in OnCreate; it keeps its default value
        /// when the item is not opened under a sales target.
        /// </summary>
        protected DateTime DateFrom;
        protected DateTime DateTo;
        protected override void OnCreate()
        {
            base.OnCreate();
            // The runtime properties are added for every parent; the rest of this method runs only
            // under a sales target parent.
            Properties.Add("Runtime_Currency_ID", BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, 0, 0);
            Properties.Add("Runtime_DateFrom", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, 0, 0);
            Properties.Add("Runtime_DateTo", BusinessProperty.BusinessPropertyDataTypeEnum.tDate, true, 0, 0);
            if (Parent == null || Parent == null || Parent.BusinessObject.ID != Constants.Sales.Objects.SalesTarget.Id)
            {
                return;
            }
            // A new item takes its sales target id from the parent.
            if (ID == 0L && Parent != null && Parent.Properties.Exists("SalesTarget_ID"))
            {
                Properties["SalesTargetItem_SalesTarget_ID"].Value = Parent.Properties["SalesTarget_ID"].ValueAsInt64;
            }
            DateFrom = Parent.Properties["SalesTarget_DateFrom"].ValueAsDateTime;
            DateTo = Parent.Properties["SalesTarget_DateTo"].ValueAsDateTime;
            // The displayed currency is the company currency of the parent target's company.
            Properties["Runtime_Currency_ID"].ManagedValue = CurrencyCalculatorFactory.Instance.GetCompanyCurrency(Parent.Properties["SalesTarget_Company_ID"].ValueAsInt64).Id;
            Properties["Runtime_DateFrom"].ManagedValue = DateFrom;
            Properties["Runtime_DateTo"].ManagedValue = DateTo;
        }
        protected override void OnLayout()
        {
            base.OnLayout();
            for (int i = 1; i <= 12; i++)
            {
                BusinessProperty propertyMonthAmount = GetMonthAmountProperty(i);
                propertyMonthAmount.ReadOnly = true;
                // Month fields are always read-only here; empty months inside the range become 0,
                // while months outside the range stay empty.
                if (MonthHelper.IsMonthInPeriod(i, DateFrom, DateTo) && propertyMonthAmount.IsEmpty)
                {
                    propertyMonthAmount.Value = decimal.Zero;
                }
            }
        }
        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            // A new-row request in the TGItems grid is marked handled and replaced by the product
            // picker before the base handler runs.
            if (sender.Name == "TGItems" && e.Name == "MenuItem.NewItem")
            {
                e.Handled = true;
                TryAddProductsToSalesItem();
            }
            base.OnControlEvent(sender, e);
            if (sender.Name == "ButtonUpdateMonthAmounts" && e.Name == "Click")
            {
                UpdateMonthAmounts();
            }
            if (sender.Name == "ButtonCalcSum" && e.Name == "Click")
            {
                CalculateBudgetSum();
            }
        }
        protected override void SetReadOnly()
        {
            // ReadOnly is reset first so the base rule decides anew; the checks after it can only
            // turn it back on.
            ReadOnly = false;
            base.SetReadOnly();
            if (ReadOnly)
            {
                return;
            }
            if (Parent != null && Parent.ReadOnly)
            {
                ReadOnly = true;
                return;
            }
            // Completed items are locked whatever the base result.
            if (Properties["SalesTargetItem_Status_Dimension_ID"].ValueAsInt64 == Constants.Sales.Dimensions.SalesTargetItemStatusCompleted.Id)
            {
                ReadOnly = true;
                return;
            }
            // While the item has at least one product row, its group cannot be changed; this is
            // re-queried from the database on each call.
            bool productsExist = Convert.ToInt64(Portal.GetSQLValue("SELECT TOP 1 1 FROM terpSalesTargetsItemsProducts WHERE SalesTargetItemProduct_SalesTargetItem_ID = " + ID)) > 0L;
            Properties["SalesTargetItem_Group_Dimension_ID"].ReadOnly = productsExist;
        }
        protected override void OnSyncUIState(BusinessProperty reason)
        {
            base.OnSyncUIState(reason);
            if (Visible && Host["TGItems"] != null)
            {
                ((TreeGrid)Host["TGItems"]).ReadOnly = ReadOnly;
            }
        }
        private BusinessProperty GetMonthAmountProperty(int monthOfYear)
        {
            // Only 1 to 12 are accepted; the column name uses the MonthShort name whose value is
            // that number, followed by CC.
            if (monthOfYear < 1 || monthOfYear > 12)
            {
                throw new ArgumentException("monthOfYear");
            }
            return Properties["SalesTargetItem_Amount" + Enum.GetName(typeof(MonthShort), monthOfYear) + "CC"];
        }
        private void TryAddProductsToSalesItem()
        {
            try
            {
                // The item is saved first so it has an ID, which both the exclusion query and the
                // new children's parent link use. A failed save adds nothing, and a data exception
                // goes to OnDataException.
                if (Save())
                {
                    AddProductsToSalesItem();
                }
            }
            catch (BW2DataException exception)
            {
                OnDataException(exception, false);
            }
        }
        private void AddProductsToSalesItem()
        {
            if (ReadOnly)
            {
                return;
            }
            MessageBoxButton button = MessageBoxButton.OK;
            // Offers active standard product variants that are not yet on any item of the same
            // sales target, found by joining this item's siblings through their shared sales
            // target id.
            string sql = "[{SQLTemplate.ProductsVariants.WhereStandard}] \r\n" +
                        "AND [{SQLTemplate.ProductsVariants.WhereStatusActive}] \r\n" +
                        "AND NOT ProductVariant_ID IN (\r\n" +
                        "    SELECT SalesTargetItemProduct_ProductVariant_ID \r\n" +
                        "    FROM terpSalesTargetsItemsProducts \r\n" +
                        "    INNER JOIN terpSalesTargetsItems sti ON sti.SalesTargetItem_ID = SalesTargetItemProduct_SalesTargetItem_ID\r\n" +
                        "    INNER JOIN terpSalesTargetsItems sti2 ON sti.SalesTargetItem_SalesTarget_ID = sti2.SalesTargetItem_SalesTarget_ID\r\n" +
                        "    WHERE sti2.SalesTargetItem_ID = " + ID + ")";
            var items = BrowseMultiSelect(Constants.Products.Groups.ProductVariants.Guid, sql, "", ref button);
            // Choosing No, or selecting nothing, creates no rows. Each selected variant becomes a
            // saved SalesTargetItemProduct whose product id is looked up from the variant.
            if (button != MessageBoxButton.No && items.Any())
            {
                foreach (long productVariantId in items)
                {
                    var item = CreateItem(Constants.Sales.Objects.SalesTargetItemProduct.Guid, false);
                    item.Properties["SalesTargetItemProduct_Product_ID"].Value = ProductBase.GetProductVariant_Product_ID(Portal, productVariantId);
                    item.Properties["SalesTargetItemProduct_ProductVariant_ID"].Value = productVariantId;
                    item.SaveAndClose();
                }
            }
        }
        [CallableAction()]
        public void CalculateBudgetSum()
        {
            decimal totalAmount;
            totalAmount = default(decimal);
            // Empty months are skipped, so Jan 100, Feb 50 and the rest empty give a total of 150.
            for (int i = 1; i <= 12; i++)
            {
                if (!GetMonthAmountProperty(i).IsEmpty)
                {
                    totalAmount += GetMonthAmountProperty(i).ValueAsDecimal;
                }
            }
            Properties["SalesTargetItem_AmountTotalCC"].ManagedValue = totalAmount;
        }
        [CallableAction()]
        public void SetStatus_InProcess()
        {
            long salesTargetId = Properties["SalesTargetItem_SalesTarget_ID"].ValueAsInt64;
            string sql = String.Format("SELECT TOP 1 1 FROM terpSalesTargets \r\n" +
                    "    WHERE SalesTarget_ID={0}\r\n" +
                    "    AND SalesTarget_Status_Dimension_ID={1}", salesTargetId, Constants.Sales.Dimensions.SalesTargetStatusInProcess.Id);

            // The query returns 1 only when the parent target is in process; otherwise the change
            // is refused with an exception before any property is set.
            if (Convert.ToInt32(Portal.GetSQLValue(sql)) != 1)
            {
                throw new LocalizableException("SalesTargetItem.InEditFailed", "Sales target should be \'In process\' status in order to set its items to \'In process\' status");
            }
            Properties["SalesTargetItem_Status_Dimension_ID"].ManagedValue = Constants.Sales.Dimensions.SalesTargetItemStatusInProcess.Id;
            SetReadOnly();
            Save();
        }

        [CallableAction()]
        public void SetStatus_Completed()
        {
            // Validation runs before the status is set, so a mismatch throws and leaves the status
            // unchanged, while the month amounts it refreshed stay on the object.
            AssertCompletedStatusValid();
            Properties["SalesTargetItem_Status_Dimension_ID"].ManagedValue = Constants.Sales.Dimensions.SalesTargetItemStatusCompleted.Id;
            SetReadOnly();
            Save();
        }

        [CallableAction()]
        public void UpdateMonthAmountsFromPersonnel()
        {
            UpdateMonthAmounts();
            Save();
        }

        private void AssertCompletedStatusValid()
        {
            // Months are refreshed first, so the check compares current amounts against the stored
            // total. For example, months summing to 1200 against a total of 1000 throw, reporting
            // sum 1200.00 and total 1000.00.
            UpdateMonthAmounts();
            decimal yearSum;
            yearSum = default(decimal);
            for (int i = 1; i <= 12; i++)
            {
                if (!GetMonthAmountProperty(i).IsEmpty)
                {
                    yearSum += GetMonthAmountProperty(i).ValueAsDecimal;
                }
            }
            decimal amountTotalCC = Properties["SalesTargetItem_AmountTotalCC"].ValueAsDecimal;
            if (yearSum != amountTotalCC)
            {
                var excp = new LocalizableException("SalesTargetSumOfMonths", "The sum of all monthly targets doesn't match the total target. Sum of all months: [{sum:f2}], expected total: [{total:f2}].");
                excp.LocalizableMessage.SetDecimal("sum", yearSum);
                excp.LocalizableMessage.SetDecimal("total", amountTotalCC);
                throw excp;
            }
        }

        private void UpdateMonthAmounts()
        {
            // Month amounts for this item's ID are written only where they differ, so unchanged
            // properties are not touched.
            var calculator = new Aggregation.SalesTargetItemBalanceCalculator(Portal);
            var yearAmountInfo = calculator.CalculateTargetItemBalance(ID);

            foreach (MonthShort monthVal in Enum.GetValues(typeof(MonthShort)))
            {
                var prop = GetMonthAmountProperty((int)monthVal);
                decimal month = yearAmountInfo.GetAmount(monthVal);
                if (prop.ValueAsDecimal != month)
                {
                    prop.Value = month;
                }
            }
        }

        private void OnSalesTargetItemPersonnelUpdated(BusinessObjectInfo boi)
        {
            if (!IsClosed && Host != null)
            {
                // Refreshes only while the form is open and hosted, and only for events about
                // SalesTargetItemPersonnel objects; other object types are ignored.
                if (boi.ID == Constants.Sales.Objects.SalesTargetItemPersonnel.Id)
                {
                    UpdateMonthAmounts();
                }
            }
        }

        /// <summary>
        /// Created, updated and deleted events all run the base handler first and then the same
        /// personnel refresh.
        /// </summary>
        protected override void OnServerEventItemUpdated(long ItemID, BusinessObjectInfo boi)
        {
            base.OnServerEventItemUpdated(ItemID, boi);
            OnSalesTargetItemPersonnelUpdated(boi);
        }

        protected override void OnServerEventItemCreated(long ItemID, BusinessObjectInfo boi)
        {
            base.OnServerEventItemCreated(ItemID, boi);
            OnSalesTargetItemPersonnelUpdated(boi);
        }

        protected override void OnServerEventItemDeleted(long ItemID, BusinessObjectInfo boi)
        {
            base.OnServerEventItemDeleted(ItemID, boi);
            OnSalesTargetItemPersonnelUpdated(boi);
        }
    }
}
