namespace Nortavex.Controls.CompanySite
{
	/// <summary>
	/// The company site.
	/// </summary>
	public class CompanySiteItem
	{
		/// <summary>
		/// The company.
		/// </summary>
		public EntityInfo Company { get; set; }

		/// <summary>
		/// The site.
		/// </summary>
		public EntityInfo Site { get; set; }
	}
}
