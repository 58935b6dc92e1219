/*
 * Subclass of ProductVariantAccountGateway that passes all constructor arguments to its base and
 * then sets m_BOGUID to the CustomerRelation object Guid.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.Connectivity.DataImport.Gateways;
using static Nortavex.Business.Constants.Accounts.Objects;

namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// Same import as its base, aimed at customer relation items.
	/// </summary>
	public class CustomerRelationsGateway : ProductVariantAccountGateway, IGateway
	{
		public CustomerRelationsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver) : base(p, config, resolver, itemResolver)
		{
			// Assigned after the base constructor runs, so this value replaces any m_BOGUID the
			// base set.
			m_BOGUID = Nortavex.Business.Constants.Products.Objects.CustomerRelation.Guid;
		}
	}
}
