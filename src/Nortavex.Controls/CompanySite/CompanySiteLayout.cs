namespace Nortavex.Controls.CompanySite
{
	/// <summary>
	/// Layout of company site info
	/// </summary>
	public class CompanySiteLayout : ModalViewModelLayout
	{
		/// <summary>
		/// Caption of the company edit.
		/// </summary>
		public string CompanyCaption { get; set; }

		/// <summary>
		/// Caption of the site edit.
		/// </summary>
		public string SiteCaption { get; set; }
	}
}
