/*
 * Creates warehouse stock items from import rows and refuses updates. With GenerateArrivals set,
 * each row is booked as a stock arrival: Order and OrderLine adapt the imported item's properties
 * to the receiving API, and a callback applies the row values to each item the booking creates.
 * Without it, the item gets an activation flag, today's date-in and the available status, then
 * goes through the normal import. The GenerateArrivals switch is read from the gateway element and
 * written back when the configuration is saved.
 */
using System;
using System.Collections;
using System.Collections.Generic;

using System.Xml.Linq;

using OblaTec.BW2Global;
using OblaTec.BW2Browser;
using BW2BusinessSuite = OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connectivity.DataImport
{
    public class WarehouseItemsGateway : Gateway, IGateway
    {
        /// <summary>
        /// Read once from the GenerateArrivals child of the gateway element. It stays false when
        /// that child is missing.
        /// </summary>
        private bool m_GenerateArrivals;

        public WarehouseItemsGateway(OblaTec.BW2Browser.Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
            : base(p, config, resolver, itemResolver)
        {
            if (config.Option != ImportOption.CreateAlways)
            {
                throw new ArgumentException("Unsupported create/update option. Supported: Create Data");
            }

            m_BOGUID = Nortavex.Business.Constants.Warehouse.Objects.WarehouseItem.Guid;

            var generateArrivalItem = config.GatewayElement.Element("GenerateArrivals");
            if (generateArrivalItem != null)
            {
                // Convert.ToBoolean accepts "true" or "false" in any case, and other text throws
                // FormatException.
                m_GenerateArrivals = Convert.ToBoolean(generateArrivalItem.Value);
            }

            m_RequiredFields.Add("WarehousePlaceItem_Company_ID");
            m_RequiredFields.Add("WarehousePlaceItem_CompanySite_ID");
            m_RequiredFields.Add("WarehousePlaceItem_Warehouse_ID");
            m_RequiredFields.Add("WarehousePlaceItem_Quantity");
        }

        /// <summary>
        /// Writes the switch back so that a saved configuration reproduces the same mode.
        /// </summary>
        protected override void AddSpecificConfigurationSettings(XElement gatewayElement)
        {
            gatewayElement.Add(new XElement("GenerateArrivals", m_GenerateArrivals));
        }

        protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
        {
            // A resolved existing item has a nonzero ID, so any row that matches stock already on
            // hand stops with an exception.
            if (bItem.ID != 0)
            {
                throw new InvalidOperationException("Warehouse item can only be created! Updating is not supported.");
            }
            else if (m_GenerateArrivals)
            {
                // Values must be on bItem first, because Order and OrderLine read every amount, id
                // and number from its properties.
                ImportItemValues(bItem, values); // set values to bItem!
                SetAdditionalProperties(bItem);
                var order = new Order(bItem);

                // Draws the next arrival number from tbw2Numbers, filtered by the item's company.
                // For example, company 5 uses the row with Number_Item_ID=5.
                var numberRedolver = new OblaTec.BW2Browser.BusinessObjects.ResolveAutoNumber(
                    "tbw2Numbers", 
                    "Number_Next", 
                    "Number_Filter='PurchaseDocument_Number_AutomaticArrival' AND Number_Item_ID=" + order.CompanyId
                );

                // The date-in comes from the imported row here. The callback gives every item the
                // booking creates the same row values.
                BW2BusinessSuite.Warehouse.ReceiveOnWarehouse.BookOrderOnStock(
                    dbs, 
                    order,
                    numberRedolver, 
                    Convert.ToDateTime(bItem.Properties["WarehousePlaceItem_DateIn"].Value),
                    "Created by stock item import",
                    bi => {
                        ImportItemValues(bi, values); // set values to bi!
                        SetAdditionalProperties(bi);
                    }
                );
            }
            else
            {
				if (ActivationAfterImport && (bItem.ID == 0)) // Only during create / import!
				{
                    bItem.Properties["WarehousePlaceItem_ImportRequiresActivation"].Value = true;
				}

				var dateInPropertyName = "WarehousePlaceItem_DateIn";
				// In this mode any imported date-in is overwritten with today.
				bItem.Properties[dateInPropertyName].Value = DateTime.Today;

				var cmStatusDimensionPropertyName = "WarehousePlaceItem_Status_Dimension_ID";
				// New stock is marked available through the dimension id resolved from a fixed
				// GUID.
				bItem.Properties[cmStatusDimensionPropertyName].Value = m_Portal.GetItemIDbyGUID(Nortavex.Business.Constants.Warehouse.Dimensions.WarehouseItemStatusAvailable.Guid);

				base.ImportItem(bItem, values, dbs);
			}
        }

        /// <summary>
        /// Adapter that presents one imported warehouse item as a one-line receiving order. Update
        /// is empty, so the booking never writes back into any order.
        /// </summary>
        private class Order : BW2BusinessSuite.Warehouse.ReceiveOnWarehouse.Order
        {
            private BusinessItem m_WarehouseItem;

            public Order(BusinessItem warehouseItem)
                : base()
            {
                m_WarehouseItem = warehouseItem;

                _lines = new List<BW2BusinessSuite.Warehouse.ReceiveOnWarehouse.Line>()
                {
                    new OrderLine(m_WarehouseItem)
                };
            }

            public override long AccountContactId
            {
                // No contact is associated with the arrival.
                get { return 0; }
            }

            public override long AccountId
            {
                // The account is looked up from the company's Company_Account_ID through the
                // portal cache.
                get { return Portal.CurrentInstance.Cache.GetItemID(CompanyId, "[{Company_Account_ID}]"); }
            }

            public override long CompanyId
            {
                get { return Convert.ToInt64(m_WarehouseItem.Properties["WarehousePlaceItem_Company_ID"].Value); }
            }

            public override long CompanySiteId
            {
                get { return Convert.ToInt64(m_WarehouseItem.Properties["WarehousePlaceItem_CompanySite_ID"].Value); }
            }

            public override long CurrencyId
            {
                // Prices are always taken in the base currency.
                get { return Nortavex.Business.CurrencyCalculatorFactory.Instance.BaseCurrency.Id; }
            }

            public override void Update(DBScript dbs)
            {
            }

            public override long WarehouseId
            {
                get { return Convert.ToInt64(m_WarehouseItem.Properties["WarehousePlaceItem_Warehouse_ID"].Value); }
            }
        }

        /// <summary>
        /// Maps the single order line onto the imported item's properties. There is no order line
        /// row behind it, so Id is 0 and both reference column names are null.
        /// </summary>
        private class OrderLine : BW2BusinessSuite.Warehouse.ReceiveOnWarehouse.Line
        {
            private BusinessItem m_WarehouseItem;

            public OrderLine(BusinessItem warehouseItem)
                : base()
            {
                m_WarehouseItem = warehouseItem;
            }

            public override string ArrivalItemRefOrderLineColumnName
            {
                get { return null; }
            }

            public override decimal CancelledQuantity
            {
                get { return 0; }
            }

            public override long Id
            {
                get { return 0; }
            }

            public override decimal NodeOrder
            {
                // Fixed at 1 because the order has exactly one line.
                get { return 1; }
            }

            public override decimal Price
            {
                get { return Convert.ToDecimal(m_WarehouseItem.Properties["WarehousePlaceItem_PrizeBC"].Value); }
            }

            public override bool ProductHasSerialNumbers
            {
                // Serial number handling is switched on only when the row supplies a serial
                // number.
                get { return !String.IsNullOrEmpty(SerialNumber); }
            }

            public override string SerialNumber
            {
                get { return Convert.ToString(m_WarehouseItem.Properties["WarehousePlaceItem_SerialNumber"].Value); }
            }

            public override string BatchNumber
            {
				get { return Convert.ToString(m_WarehouseItem.Properties["WarehousePlaceItem_BatchNumber"].Value); }
            }

			public override long WarehousePlaceId
			{
				get { return Convert.ToInt64(m_WarehouseItem.Properties["WarehousePlaceItem_WarehousePlace_ID"].Value); }
			}

			public override long ProductId
            {
				get { return Convert.ToInt64(m_WarehouseItem.Properties["WarehousePlaceItem_Product_ID"].Value); }
            }

            public override bool ProductRequiresControlByReceiving
            {
                get { return false; }
            }

            public override long ProductVariantId
            {
                get { return Convert.ToInt64(m_WarehouseItem.Properties["WarehousePlaceItem_ProductVariant_ID"].Value); }
            }

            public override decimal Quantity
            {
                get { return Convert.ToDecimal(m_WarehouseItem.Properties["WarehousePlaceItem_Quantity"].Value); }
            }

            public override string WarehouseItemRefOrderLineColumnName
            {
                get { return null; }
            }

            public override long FlagId
            {
                get { return Convert.ToInt64(m_WarehouseItem.Properties["WarehousePlaceItem_Flag_Dimension_ID"].Value); }
            }

            public override long PriorityId
            {
                get { return Convert.ToInt64(m_WarehouseItem.Properties["WarehousePlaceItem_Priority_Dimension_ID"].Value); }
            }
        }
    }
}
