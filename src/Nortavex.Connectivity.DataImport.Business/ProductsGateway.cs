/*
 * Gateway for importing products. It targets the Product business object, matches existing items
 * by Product_Code unless another item resolver is given, and requires code, unit, and sales and
 * purchase tax code and financial account fields. When activation after import is on, new items
 * are marked as requiring activation.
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
	public class ProductsGateway : Gateway, IGateway
	{
		#region Constructor

		public ProductsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver) : base(p, config, resolver, itemResolver)
		{
			base.m_BOGUID = Nortavex.Business.Constants.Products.Objects.Product.Guid;

			// Only a null item resolver is replaced. A resolver passed in is kept.
			if (itemResolver == null)
			{
				m_ItemResolver = new KeyFieldTableResolver(p, "Product_Code");
			}

			m_RequiredFields.Add("Product_Code");
			m_RequiredFields.Add("Product_Unit_ID");
			m_RequiredFields.Add("ProductVariantPrize_Sales_Taxcode_ID");
			m_RequiredFields.Add("ProductVariantPrize_Sales_FinancialAccount_ID");
			m_RequiredFields.Add("ProductVariantPrize_Purchase_Taxcode_ID");
			m_RequiredFields.Add("ProductVariantPrize_Purchase_FinancialAccount_ID");
		}

		#endregion

		#region Protected Methods

		protected override void ImportItem(BusinessItem bItem, Hashtable values, DBScript dbs)
		{
			// Only items whose ID is 0 are flagged. Items that already have an id are left as they
			// are.
			if (ActivationAfterImport && bItem.ID == 0)
			{
				bItem.Properties["Product_ImportRequiresActivation"].Value = true;
			}

			base.ImportItem(bItem, values, dbs);
		}

		#endregion
	}
}
