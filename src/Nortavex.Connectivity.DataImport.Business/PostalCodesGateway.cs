/*
 * Imports postal codes as lookup items of a fixed business object. By default it resolves existing
 * entries by Lookup_ExternalKey and requires key, both values and the external key in each record.
 */
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Portal = OblaTec.BW2Browser.Portal;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Tools;


namespace Nortavex.Connectivity.DataImport
{
	public class PostalCodesGateway : Gateway, IGateway
	{
		public PostalCodesGateway(Portal p, DataImportConfig config, IGatewayResolver resolver, KeyFieldResolver itemResolver)
			: base(p, config, resolver, itemResolver)
		{
			m_BOGUID = "e5137f0b-d64f-48ac-95d1-edd40a9f217f";
			if(itemResolver == null)
			{
				m_ItemResolver = new KeyFieldTableResolver(p, "Lookup_ExternalKey");
			}
			m_RequiredFields.Add("Lookup_Key");
			m_RequiredFields.Add("Lookup_Value");
			m_RequiredFields.Add("Lookup_Value2");
			m_RequiredFields.Add("Lookup_ExternalKey");
		}

		protected override void SetProperty(BusinessItem bItem, PropertyInfo prop, string value)
		{
			// The filter dimension arrives as a dimension code and is turned into its id; an
			// unknown code aborts the record with an exception.
			if(prop.Name == "Lookup_Filter_Dimension_ID")
			{
				long id = FindID(prop.BrowseGUID, value, "[{Dimension_Code}]");
				if (id != 0L)
				{
					bItem.Properties["Lookup_Filter_Dimension_ID"].ManagedValue = id;
				}
				else
				{
					throw new Exception("Value not found");
				}
			}
			else
			{
				base.SetProperty(bItem, prop, value);
			}
		}
	}
}
