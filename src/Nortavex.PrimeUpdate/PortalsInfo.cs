/*
 * XML model of Portals.xml: a Configuration root holding a Portals element, which contains
 * repeated Portal entries.
 */
namespace Nortavex.PrimeUpdate
{
	using System;
	using System.Collections.Generic;
	using System.Xml.Serialization;

	[XmlRoot("Configuration")]
	public class PortalConfigurationInfo
	{
		[XmlElement("Portals")]
		public Portals Portals { get; set; }
	}

	public class Portals
	{
		/// <summary>
		/// XmlElement on the list makes each Portal element appear directly under Portals, with no
		/// extra wrapper element.
		/// </summary>
		[XmlElement("Portal")]
		public List<PortalInfo> Items { get; set; }
	}

	public class PortalInfo
	{
		[XmlElement("Guid")]
		public Guid Guid { get; set; }

		[XmlElement("DisplayName")]
		public string DisplayName { get; set; }

		[XmlElement("ConnectionURL")]
		public string ConnectionURL { get; set; }

		[XmlElement("UpdateURL")]
		public string UpdateURL { get; set; }

        /// <summary>
        /// Without an attribute, this property serializes as an element named Version.
        /// </summary>
        public string Version { get; set; }
    }
}
