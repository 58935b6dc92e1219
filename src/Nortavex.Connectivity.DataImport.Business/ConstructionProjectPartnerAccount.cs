/*
 * Carries one construction project partner account as plain settable properties: external key,
 * project title, name, address and phone strings, a partner type code and name, and an XElement.
 * It does no validation and sets no defaults, so every property starts null.
 */
using System;
using System.Xml.Linq;
using OblaTec.BusinessSuite;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Portal = OblaTec.BW2Browser.Portal;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Connectivity.DataImport
{
	public class ConstructionProjectPartnerAccount
	{
		public ConstructionProjectPartnerAccount()
		{
		}

		public String ExternalKey { get; set; }
		public String ProjectTitle { get; set; }
		public String Lastname { get; set; }
		public String AddressLine { get; set; }
		public String PostalCode { get; set; }
		public String Street { get; set; }
		public String HouseNumber { get; set; }
		public String City { get; set; }
		public String Phone { get; set; }
		public String PartnerTypeCode { get; set; }
		public String PartnerTypeName { get; set; }
		public XElement XAccount { get; set; }
	}
}
