using System;
using System.Collections.Generic;

namespace Nortavex.Business.SalesPurchase.PurchaseOrderConversion
{
    /// <summary>
    /// What a purchase order is made from: the sales document's header data and its chosen lines.
    /// </summary>
    public class PurchaseOrderSourceDocumentData
    {
        public Int64 CompanyId { get; set; }
        public Int64 CompanySiteId { get; set; }
        public Int64 ProjectId { get; set; }
        public Int64 DeliveryAddressId { get; set; }
        public string DeliveryAddress { get; set; }
        public List<PurchaseOrderSourceDocumentItemData> Items { get; set; } = new List<PurchaseOrderSourceDocumentItemData>();
    }
}
