/*
 * Account gateway that marks every account it imports as an individual account before the
 * AccountsGateway import runs.
 */
using System.Collections;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BusinessExtensions;

namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// Imports fiancial accounts objects
	/// </summary>
	public class IndividualAccountsGateway : AccountsGateway
	{
		#region constructor

		/// <summary>
		/// constructor
		/// </summary>
		public IndividualAccountsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver) : base(p, config, resolver, itemResolver)
		{
		}

		#endregion

		#region Public/Internal/Protected Methods

		protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
		{
			// The flag is set before base.ImportItem so the base import handles the item with the
			// flag already on.
			bItem.Properties["Account_IsIndividualAccount"].Value = true;
			base.ImportItem(bItem, values, dbs);
		}
		#endregion
	}
}
