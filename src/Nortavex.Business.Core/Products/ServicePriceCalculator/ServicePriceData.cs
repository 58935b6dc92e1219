/*
 * Plain data carriers for a service price calculation: a price entry by price type, currency and
 * price group, a project price per personnel and product, and a source object bundling both lists
 * with group numbers, per-unit counts, a company id and a work cost entry. None of them validates
 * or computes anything.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Products.ServicePriceCalculator
{
    public class ServicePriceData
    {
        public ServicePriceType PriceType { get; set; }

        public long CurrencyId { get; set; }

        public PriceGroupNumber GroupNumber { get; set; }

        public decimal Price { get; set; }
    }

    public class ProjectPriceInfo
    {
        public long PersonnelId { get; set; }

        public long ProductId { get; set; }

        public decimal Price { get; set; }
    }

    public class ServicePriceCalculatorSource
    {
        public IEnumerable<ServicePriceData> Prices { get; set; }

        public IEnumerable<ProjectPriceInfo> ProjectPrices { get; set; }

        public PriceGroupNumber PriceGroupNumber { get; set; }

        public int ProjectPriceGroupNumber { get; set; }

        public int PricePerProductUnits { get; set; }

        public int CostsPerProductUnits { get; set; }

        public long CompanyId { get; set; }

        public ServicePriceData WorkCost { get; set; }
    }
}
