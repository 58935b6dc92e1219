/*
 * Holds contribution margin figures for one project. Revenue and third-party amounts are split
 * into invoices, credit notes and corrections, and internal costs into services and expenses. Flat
 * read-only properties expose each part and its total.
 */
namespace Nortavex.Controls.Preview
{
	public class ProjectContributionMarginInfo
	{
		public string ProjectNumber { get; set; }
		public string ProjectName { get; set; }
		public ProjectContributionMarginItemInfo Revenue { get; set; }
		public ProjectContributionMarginItemInfo ThirdParty { get; set; }
		public ProjectContributionMarginInternalInfo Internal { get; set; }

		/// <summary>
		/// Revenue, ThirdParty and Internal must all be set before any of these derived properties
		/// is read.
		/// </summary>
		public decimal RevenueInvoices => Revenue.Invoices;
		public decimal RevenueCreditNotes => Revenue.CreditNotes;
		public decimal RevenueCorrections => Revenue.Corrections;
		public decimal RevenueTotal => Revenue.Total;

		public decimal ThirdPartyInvoices => ThirdParty.Invoices;
		public decimal ThirdPartyCreditNotes => ThirdParty.CreditNotes;
		public decimal ThirdPartyCorrections => ThirdParty.Corrections;
		public decimal ThirdPartyTotal => ThirdParty.Total;

		public decimal InternalServices => Internal.Services;
		public decimal InternalExpenses => Internal.Expenses;
		public decimal InternalTotal => Internal.Total;

		/// <summary>
		/// The margin is revenue less third-party and internal costs: revenue 1000, third party 300
		/// and internal 200 give 500.
		/// </summary>
		public decimal Total => Revenue.Total - ThirdParty.Total - Internal.Total;
	}

	public class ProjectContributionMarginItemInfo
	{
		public decimal Invoices { get; set; }
		public decimal CreditNotes { get; set; }
		public decimal Corrections { get; set; }
		/// <summary>
		/// Credit notes are subtracted and corrections are added with their sign, so 500 - 50 +
		/// (-20) = 430.
		/// </summary>
		public decimal Total => Invoices - CreditNotes + Corrections;
	}

	public class ProjectContributionMarginInternalInfo
	{
		public decimal Services { get; set; }
		public decimal Expenses { get; set; }
		public decimal Total => Services + Expenses;
	}
}
