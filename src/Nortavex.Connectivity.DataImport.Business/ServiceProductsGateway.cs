/*
 * Product gateway for service products. It targets the service product business object and
 * prohibits four variant fields for warehouse, charge number and serial number handling.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BusinessExtensions;

namespace Nortavex.Connectivity.DataImport
{
	public class ServiceProductsGateway : ProductsGateway
	{
		#region Constructor

		public ServiceProductsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver) : base(p, config, resolver, itemResolver)
		{
			// This replaces the Product guid that the base constructor has already set.
			base.m_BOGUID = Nortavex.Business.Constants.Products.Objects.ServiceProduct.Guid;
			m_ProhibitedFields.AddRange(new string[] { "ProductVariant_WarehousePlaceManaged",
																								"ProductVariant_WarehouseManaged",
																								"ProductVariant_RequireChargeNumbers",
																								"ProductVariant_RequireSerialNumbers" });
		}

		#endregion
	}
}
