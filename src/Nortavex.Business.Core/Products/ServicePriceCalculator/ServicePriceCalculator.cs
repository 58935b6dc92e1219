/*
 * Input and output types for service pricing, with no logic. The parameters repeat part of the
 * general calculator inputs without deriving from them, and add project and employee ids.
 * ServicePriceInfo returns a price and a cost, each with its own per-units count.
 */
using System;
using Nortavex.Business.Products.PriceCalculator;

namespace Nortavex.Business.Products.ServicePriceCalculator
{
    public class ServicePriceCalculatorParameters
	{
		public long ProductId { get; set; }
		public Int64 AccountId { get; set; }
		public DateTime Date { get; set; }

		public long CurrencyId { get; set; }

		public long CompanyCurrencyId { get; set; }
		public decimal InputCurrencyRate { get; set; }
		public decimal CurrencyRate { get; set; }
		public long ProjectId { get; set; }
		public long EmployeeId { get; set; }
	}

	public class ServicePriceInfo
	{
		public long CurrencyId { get; set; }

		public decimal Price { get; set; }

		public int PricePerProductUnits { get; set; }

		public decimal Costs { get; set; }

		public int CostPerProductUnits { get; set; }
	}
}
