/*
 * Derives supplier, warehouse and delivery settings for a new purchase order from the selected
 * sales lines, then starts the conversion. CreatePurchaseOrder loads line data through the source
 * loader and turns it into parameters in Calculate. When supplier or warehouse is still undefined,
 * it shows a selection dialog, and it proceeds only if both are defined afterwards.
 * CalculateWarehouseId picks a warehouse shared by every line.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business;

namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    public class PurchaseOrderGenerator : IPurchaseOrderGenerator
    {
        protected readonly Portal portal;

        public PurchaseOrderGenerator(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Returns ItemUniqueId.Empty when supplier or warehouse is still undefined after the
        /// dialog, for example when the user cancels it.
        /// </summary>
        public virtual ObjectModel.ItemUniqueId CreatePurchaseOrder(long salesDocumentId, Dictionary<long, decimal> quantities)
        {
            //If some product have no main supplier, we need to ask for warehouse and main supplier
            var items = quantities.Keys;

            // The loader and the conversion are resolved from the container on each call, so
            // registered replacements take effect.
            var sourceData = ContainerFactory.GetItem<IPurchaseOrderSourceDocumentLoader>().Load(salesDocumentId, items);
            var parameters = Calculate(sourceData);

            if (!parameters.SupplierAndWarehouseDefined)
            {
                AskForWarehouseAndSupplier(parameters, sourceData.CompanySiteId);

                if (!parameters.SupplierAndWarehouseDefined)
                {
                    return ObjectModel.ItemUniqueId.Empty;
                }
            }

            return ContainerFactory.GetItem<IPurchaseOrderConversion>().ConvertDocument(salesDocumentId, quantities,
                parameters);
        }

        protected virtual PurchaseOrderConversionParameters Calculate(PurchaseOrderSourceDocumentData data)
        {
            // Null data or data with no lines throws before any parameter is set.
            if (data == null || !data.Items.Any())
            {
                throw new ArgumentException("Purchase order source document is null or has no items");
            }

            var parameters = new PurchaseOrderConversionParameters { ProjectId = data.ProjectId };

            // A single line requiring delivery makes the whole order require delivery.
            parameters.RequiresDelivery = data.Items.Any(x => x.RequiresDelivery);

            var mainSupplierIds = data.Items.Select(x => x.SupplierId).Distinct().ToList();

            // A supplier is set only when all lines agree. For example, suppliers {7, 7} give 7,
            // while {7, 9} give 0 and leave the choice to the dialog.
            parameters.SupplierId = mainSupplierIds.Count == 1 ? mainSupplierIds.First() : 0;

            if (parameters.RequiresDelivery)
            {
                //calculate warehouse location for the PO
                parameters.WarehouseId = CalculateWarehouseId(data);
            }
            else
            {
                //set delivery address id and address otherwise
                parameters.DeliveryAddressId = data.DeliveryAddressId;
                parameters.DeliveryAddress = data.DeliveryAddress;
            }

            return parameters;
        }

        /// <summary>
        /// Starts with the first line's item, supplier-default and variant-default warehouses and
        /// intersects them with each line's three. It returns the first survivor in the first
        /// line's order, or 0 if none survive. For example, {3, 5, 8} and {5, 3, 0} leave {3, 5},
        /// so 3 is returned. A 0 shared by all lines counts like any other id.
        /// </summary>
        protected long CalculateWarehouseId(PurchaseOrderSourceDocumentData data)
        {
            var candidates = new List<long>
            {
                data.Items.First().ItemWarehouseId,
                data.Items.First().SupplierDefaultWarehouseId,
                data.Items.First().ProductVariantDefaultWarehouseId
            };

            foreach (var item in data.Items)
            {
                // Stops as soon as no warehouse is common to the lines seen so far.
                if (!candidates.Any())
                {
                    break;
                }

                IEnumerable<long> c = new List<long>
                {
                    item.ItemWarehouseId,
                    item.SupplierDefaultWarehouseId,
                    item.ProductVariantDefaultWarehouseId
                };

                candidates = candidates.Intersect(c).ToList();
            }

            return candidates.FirstOrDefault();
        }

        /// <summary>
        /// The dialog is prefilled from the parameters, and its values are copied back only on OK.
        /// It is always closed in finally, and the caller rechecks SupplierAndWarehouseDefined.
        /// </summary>
        protected virtual void AskForWarehouseAndSupplier(PurchaseOrderConversionParameters parameters, long companySiteId)
        {
            SupplierWarehouseSelection supplierWarehouse = null;

            try
            {
                supplierWarehouse = (SupplierWarehouseSelection)portal.CreateItem(Constants.Purchase.Objects.SupplierAndWarehouseSelectionDialog.Guid);

                supplierWarehouse.CompanySiteId = companySiteId;
                supplierWarehouse.SupplierId = parameters.SupplierId;
                supplierWarehouse.WarehouseId = parameters.WarehouseId;
                supplierWarehouse.RequiresDelivery = parameters.RequiresDelivery;

                if (supplierWarehouse.ShowDialog() == BusinessItem.BW2DialogResult.OK)
                {
                    parameters.SupplierId = supplierWarehouse.SupplierId;
                    parameters.WarehouseId = supplierWarehouse.WarehouseId;
                }
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(supplierWarehouse);
            }
        }
    }
}
