using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.CompanySite
{
	/// <summary>
	/// Model for company site view.
	/// </summary>
	public class CompanySiteModel : ModalViewModel<CompanySiteLayout, CompanySiteItem>
	{
		/// <summary>
		/// List of companies.
		/// </summary>
		public ICollection<EntityInfo> Companies { get; set; }

		/// <summary>
		/// Func to get sites for selected company.
		/// </summary>
		public Func<IInteractive, int, Task<IEnumerable<EntityInfo>>> GetSitesFunc { get; set; }
	}
}
