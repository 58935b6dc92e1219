/*
 * Carries the team, warehouse, delivery flag and subject used when converting a support request.
 */
using System;

namespace Nortavex.Business.Sales.SupportRequestConversion
{
    public class SupportRequestConversionParameters
    {
        public Int64 TeamId { get; set; }
        public Int64 WarehouseId { get; set; }
        public bool RequiresDelivery { get; set; }
        public string Subject { get; set; }
    }
}
