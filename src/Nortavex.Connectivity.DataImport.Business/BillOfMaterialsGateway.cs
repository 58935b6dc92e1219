/*
 * Imports bills of materials from flat rows, where consecutive rows with the same key form one
 * BOM. Columns whose names start with BillOfMaterialItem belong to a position line; all others
 * belong to the BOM header. ImportElementItem collects rows into the current BillOfMaterial and,
 * when the key changes, flushes the finished one. ImportGatewayObject saves the header item and
 * then creates one position item per line in the same script. Only CreateAlways with batch size
 * one and no single transaction is accepted.
 */
using static Nortavex.Business.Constants.Products.Objects;
using System;
using System.Collections;
using System.Linq;
using System.Text;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Connectivity.DataImport
{
	public class BillOfMaterialsGateway : ProductsGateway, IGateway
	{
		private const string PositionGUID = "3dd17269-8cfc-4d3f-91ff-63ca2a3cf7bb";
		string m_KeyValue = "";
		public BillOfMaterialsGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
			: base(p, config, resolver, itemResolver)
		{
			m_BOGUID = Nortavex.Business.Constants.Products.Objects.BillOfMaterials.Guid;
			m_SkipRequiredFieldCheck = true;
			if (config.Option != ImportOption.CreateAlways)
				throw new ArgumentException("Unsupported create/update option. Supported: CreateAlways");
			if (config.BatchSize != 1 || config.SingleTransaction)
				throw new ArgumentException("Unsupported configuration. Batch size should be set to one and single transaction option should be deactivated");
		}

		protected override void CheckPropertyRequiredFields(string BOGUID, StringBuilder missedFields)
		{
			// Required fields are checked for both the BOM object and the position object, since
			// one row feeds both.
			base.CheckPropertyRequiredFields(BOGUID, missedFields);
			base.CheckPropertyRequiredFields(PositionGUID, missedFields);
		}

		protected override void SetProperty(BusinessItem bItem, OblaTec.BW2Browser.Infos.PropertyInfo prop, string value)
		{
			base.SetProperty(bItem, prop, value);
			// Runs only for a non-empty product value on a silent item. When the resolved product
			// ID is nonzero and its cached business object is anything other than the variant
			// product, the same value is also written to the variant property.
			if (string.Compare(prop.Name, "BillOfMaterialItem_Product_ID", true) == 0 && bItem.Silent
				&& !string.IsNullOrEmpty(value))
			{
				long placeholder = Convert.ToInt64(bItem.Properties["BillOfMaterialItem_Product_ID"].Value);
				if (placeholder != 0 && string.Compare(m_Portal.Cache.GetItemBOGUID(placeholder), Nortavex.Business.Constants.Products.Objects.VariantProduct.Guid, true) != 0)
					base.SetProperty(bItem, bItem.BusinessObject.PropertyInfos["BillOfMaterialItem_ProductVariant_ID"], value);
			}
		}

		protected override void ImportElementItem(DBScript dbs, ref int importedCount)
		{
			// A key that differs from the previous row flushes the BOM collected so far and starts
			// a new one; a key reappearing after another key starts a separate BOM. A first row
			// with an empty key matches the initial empty m_KeyValue and throws, because no BOM
			// exists yet.
			if (m_KeyValue != GetValue(m_ItemResolver.KeyFields.First()))
			{
				ImportGatewayObject(dbs, ref importedCount);
				m_CurrentObject = new BillOfMaterial(m_Items, m_ItemResolver.KeyFields.First());
				m_KeyValue = m_CurrentObject.Key;
				// A non-empty key that already resolves to an existing item aborts the import, so
				// each BOM is created only once.
				if (!string.IsNullOrEmpty(m_KeyValue) && m_ItemResolver.ResolveID(new[] { m_KeyValue }) != null)
					throw new ArgumentException(string.Format("BOM with key [{0}] already exists. The key should be unique.", m_KeyValue));
			}
			else
			{
				if (m_CurrentObject == null)
					throw new InvalidOperationException("BOM for a new line is not found. Check, the BOM key field is filled out and correctly configured in the item resolver");
				m_CurrentObject.Lines.Add(new Position(m_Items));
			}
		}

		protected override void ImportGatewayObject(GatewayObject gwObject, DBScript dbs)
		{
			BillOfMaterial bom = gwObject as BillOfMaterial;
			BusinessItem item = null;
			try
			{
				// The created flag decides whether the create or the update event is raised
				// afterwards. A null item is reported as ignored.
				bool created = GetBusinessItem(ref item, bom.Properties);
				if (item != null)
				{
					ImportItem(item, bom.Properties, dbs);
					if (item != null)
					{
						for (int i = 0; i < bom.Lines.Count; i++)
						{
							Position position = (Position)bom.Lines[i];
							// Node order is 1-based, so the third line gets 3 unless the file sets
							// it.
							var positionItem = CreatePosition(item, position, i + 1);
							if (positionItem != null)
								positionItem.SaveAndCloseToDBScript(dbs);
						}
					}
					else
						throw new ArgumentException();
					if (created)
						_OnCreateItem(item, null);
					else
						_OnUpdateItem(item, null);
				}
				else
					_OnIgnoreItem(bom.Properties, null);
				if (item != null)
					item.CloseToDBScript(dbs);
			}
			finally
			{
				// Closes the item if an exception left it open.
				if (item != null && !item.IsClosed)
					item.Close();
			}
		}

		BusinessItem CreatePosition(BusinessItem biBillOfMaterial, Position position, int nodeOrder)
		{
			BusinessItem item = biBillOfMaterial.CreateItem(PositionGUID);
			// Both parent references point at the BOM through a ResolveID of its unique ID rather
			// than a numeric ID.
			item.Properties["BillOfMaterialItem_Parent_Product_ID"].ManagedValue = new ResolveID(biBillOfMaterial.UniqueId);
			item.Properties["BillOfMaterialItem_Parent_ProductVariant_ID"].ManagedValue = new ResolveID(biBillOfMaterial.UniqueId);
			ImportItemValues(item, position.Properties);
			if (item.Properties["BillOfMaterialItem_NodeOrder"].Value == null)
				item.Properties["BillOfMaterialItem_NodeOrder"].ManagedValue = nodeOrder;
			return item;
		}

		class BillOfMaterial : GatewayObject
		{
			public BillOfMaterial(Hashtable items, string keyField)
			{
				m_Key = (string)items[keyField];
				foreach (DictionaryEntry item in items)
				{
					// The first row supplies both the header columns and the first position line.
					if (!(item.Key as string).StartsWith("BillOfMaterialItem",StringComparison.InvariantCultureIgnoreCase))
						m_Properties.Add(item.Key, item.Value);
				}
				Lines.Add(new Position(items));
			}
		}

		class Position : GatewayObject
		{
			public Position(Hashtable items)
			{
				foreach (DictionaryEntry item in items)
				{
					if ((item.Key as string).StartsWith("BillOfMaterialItem", StringComparison.InvariantCultureIgnoreCase))
						m_Properties.Add(item.Key, item.Value);
				}
			}
		}
	}
}
