/*
 * Turns selected lines of a sales document into a support request. CreateSupportRequest loads the
 * lines, and Calculate derives the subject, the delivery flag and a proposed warehouse. The user
 * then confirms team and warehouse in a dialog, and only then does the conversion run. The same
 * parameters object is filled by Calculate and by the dialog step before it reaches
 * ConvertDocument.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Sales.SupportRequestConversion
{
    public class SupportRequestGenerator : ISupportRequestGenerator
    {
        protected readonly OblaTec.BW2Browser.Portal portal;

        public SupportRequestGenerator(OblaTec.BW2Browser.Portal portal)
        {
            this.portal = portal;
        }

        public virtual ItemUniqueId CreateSupportRequest(long salesDocumentId, List<long> salesDocumentItemIds)
        {
            var source = ContainerFactory.GetItem<ISupportRequestSourceDocumentLoader>().Load(salesDocumentId, salesDocumentItemIds);

            var parameters = Calculate(source);

            // Cancelling the dialog stops the conversion and returns ItemUniqueId.Empty instead of
            // a request id.
            if (!AskForWarehouseAndTeam(parameters, source.CompanySiteId))
            {
                return ItemUniqueId.Empty;
            }

            var supportRequestConversion = ContainerFactory.GetItem<ISupportRequestConversion>();

            var supportRequestId = supportRequestConversion.ConvertDocument(salesDocumentId, salesDocumentItemIds, parameters);

            return supportRequestId;
        }

        protected virtual SupportRequestConversionParameters Calculate(SupportRequestSourceDocumentData data)
        {
            if (data == null || !data.Items.Any())
            {
                throw new ArgumentException("Service order source document is null or has no product lines");
            }

            // Delivery is required when any line needs it. A blank subject falls back to the
            // business object name and document number, e.g. "Order 1042".
            SupportRequestConversionParameters retParameters = new SupportRequestConversionParameters()
            {
                RequiresDelivery = data.Items.Any(x => x.RequiresDelivery),
                Subject = !string.IsNullOrEmpty(data.Subject) ? data.Subject : $"{data.BusinessObjectName} {data.Number}"
            };

            if (retParameters.RequiresDelivery)
            {
                retParameters.WarehouseId = CalculateWarehouseId(data);
            }

            return retParameters;
        }

        protected long CalculateWarehouseId(SupportRequestSourceDocumentData data)
        {
            // Starts from the first line's three candidates and intersects them with every line's
            // candidates. Intersect keeps the first sequence's order, so the item warehouse wins
            // over the supplier and variant defaults. Example: {5,7,9} and {7,9,2} leave {7,9} and
            // return 7; with nothing in common the result is 0.
            IEnumerable<long> buffer = new List<long>() { data.Items.First().ItemWarehouseId, data.Items.First().SupplierDefaultWarehouseId, data.Items.First().ProductVariantDefaultWarehouseId };

            foreach (var item in data.Items)
            {
                // Stops once nothing is shared, since further intersections cannot add entries
                // back.
                if (!buffer.Any())
                {
                    break;
                }

                IEnumerable<long> localBuffer = new List<long>() { item.ItemWarehouseId, item.SupplierDefaultWarehouseId, item.ProductVariantDefaultWarehouseId };
                buffer = buffer.Intersect(localBuffer);
            }

            return buffer.FirstOrDefault();
        }

        protected virtual bool AskForWarehouseAndTeam(SupportRequestConversionParameters parameters, long companySiteId)
        {
            TeamWarehouseSelection item = null;

            try
            {
                item = (TeamWarehouseSelection)portal.CreateItem(Constants.Sales.Objects.TeamAndWarehouseSelectionDialog.Guid, false);

                item.CompanySiteId = companySiteId;
                item.WarehouseId = parameters.WarehouseId;
                item.RequiresDelivery = parameters.RequiresDelivery;

                // Team and warehouse are copied back only on OK, replacing the computed warehouse
                // with the user's choice.
                if (item.ShowDialog() != OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK)
                {
                    return false;
                }

                parameters.TeamId = item.TeamId;
                parameters.WarehouseId = item.WarehouseId;

                return true;
            }
            finally
            {
                // Runs on OK, on cancel and on exceptions, so the dialog item is closed on every
                // path.
                OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(item);
            }
        }
    }
}
