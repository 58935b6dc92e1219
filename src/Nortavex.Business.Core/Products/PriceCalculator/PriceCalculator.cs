/*
 * Shared data shapes for price calculation, with no logic of their own. DiscountData and the two
 * abstract bases are extended by the purchase and sales variants, which add discount-type fields
 * and extra inputs. PriceData holds one price per currency, price type and group. PriceAndDiscount
 * carries a resulting price, currency, discount percent and text.
 */
using System;
using System.Collections.Generic;
using Nortavex.Business.Products.PriceCalculator.Purchase;
using Nortavex.Models.Portals.Base;

namespace Nortavex.Business.Products.PriceCalculator
{
	public abstract class DiscountData
	{
		public PriceGroupNumber GroupNumber { get; set; }

		public long CustomerDiscountGroupId { get; set; }

		public decimal DiscountPercent { get; set; }

		public TranslationValue DiscountCaption { get; set; }

		public TranslationValue DiscountTypeCaption { get; set; }
	}

	public class PriceData
	{
		public long CurrencyId { get; set; }
		public decimal Price { get; set; }
		public PriceType PriceType { get; set; }
		public PriceGroupNumber GroupNumber { get; set; }
	}

	public abstract class PriceCalculatorSourceBase
	{
		/// <summary>
		/// Candidate prices; entries in one currency can differ by PriceType or GroupNumber.
		/// </summary>
		public IEnumerable<PriceData> Prices { get; set; }
		public int LanguageNumber { get; set; }
		public int AccountLanguageNumber { get; set; }
		public int CurrentUserLanguageNumber { get; set; }
		public long ProductTaxCodeId { get; set; }
	}

	public abstract class PriceCalculatorParametersBase
	{
		public long ProductId { get; set; }

		public long ProductVariantId { get; set; }

		public long CompanyId { get; set; }

		public long AccountId { get; set; }

		public long LanguageId { get; set; }

		public DateTime Date { get; set; }

		public decimal Quantity { get; set; }

		public long CurrencyId { get; set; }

		public long CompanyCurrencyId { get; set; }
		public decimal InputCurrencyRate { get; set; }
		public decimal CurrencyRate { get; set; }

		public long TaxCodeId { get; set; }
	}

	public class PriceAndDiscount
	{
		public decimal Price { get; set; }
		public long CurrencyId { get; set; }
		public decimal DiscountPercent { get; set; }
		public string DiscountText { get; set; }
	}
}
