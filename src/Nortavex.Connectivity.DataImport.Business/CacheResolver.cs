using System;
using System.Linq;
using System.Collections.Generic;
using System.Xml.Linq;
using static Nortavex.Business.Constants.Products.Objects;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// This resolver uses the Cache to resolve ids
	/// It assume that the browse guid of the property is the guid of the referenced business object
	/// </summary>
	public class CacheResolver : IGatewayResolver
	{
		/// <summary>
		/// Keeps the cache formats used during lookup
		/// </summary>
		private readonly string[] m_Formats;

		/// <summary>
		/// Constructs a new instance of the resolver
		/// </summary>
		public CacheResolver() : this(new string[] { "Short", "Medium" })
		{
		}

		/// <summary>
		/// Constructs a new instance of the resolver from Xml configuration
		/// </summary>
		public CacheResolver(XElement config) : this(config.Elements("Format").Select(field => field.Value))
		{

		}

		/// <summary>
		/// Constructs a new instance of the resolver
		/// </summary>
		/// <param name="formats">The cache formats used during lookup</param>
		public CacheResolver(IEnumerable<string> formats)
		{
			// The order of formats is kept because lookup tries them in this order and stops at
			// the first hit.
			m_Formats = formats.ToArray();
		}

		/// <summary>
		/// Assigns the the value of the property to the id for the value resolved through the cache
		/// </summary>
		public void ResolveID(BusinessItem bItem, PropertyInfo prop, string value)
		{
			BusinessProperty bProp = bItem.Properties[prop.Name];

			// A property with no browse target is not a reference, so the raw text is assigned
			// unchanged.
			if (string.IsNullOrEmpty(prop.BrowseGUID))
			{
				bProp.Value = value;
				return;
			}

			// Try to find item in formats sort, medium (in this order)
			// From these formats try to get the item from the cache with this value
			// and return the id
			long id = 0;

			foreach (string format in m_Formats)
			{
				id = LookupIdInCache(bItem, prop, format, value);

				if (id != 0)
				{
					break;
				}
			}

			// Unit is a special case. It keeps the UnitCode in the Sort field. Medium stores the Name of the unit
			// Search for a unit, using the [UnitCode] as a specific format
			if (id == 0 && string.Compare(prop.BrowseGUID, QuantityUnit.Guid, true) == 0)
			{
				id = LookupIdInCache(bItem, prop, "[{Unit_Code}]", value);
			}

			// An unresolved reference fails the item rather than leaving the property empty.
			if (id == 0)
			{
				throw new ArgumentException(string.Format("Unable to assign value [{0}] to property [{1}]. The value cannot be resolved to an id from the Cache", value, prop.Name));
			}

			bProp.Value = id;
		}

		/// <summary>
		/// Performs cache lookup for specific format
		/// </summary>
		/// <param name="bItem">The business item being exported</param>
		/// <param name="prop">propertyInfo for the property of the item being exported</param>
		/// <param name="format">The cache format used in lookup</param>
		/// <param name="value">The value to be resolved through the cache</param>
		/// <exception cref="ArgumentException">Throws exception if more then one goods are found as exect match for the value to be resolved</exception>
		protected long LookupIdInCache(BusinessItem bItem, PropertyInfo prop, string format, string value)
		{
			IEnumerable<CacheLookupMatch> matches = bItem.Portal.Cache.LookupItemIDs(prop.BrowseGUID, value, format, "", false);

			// A single exact match wins over any number of partial matches; two or more exact
			// matches are ambiguous and throw.
			int exactmatches = matches.Sum(x => { return (x.IsExactMatch == true) ? 1 : 0; });

			if (exactmatches == 1)
			{
				return matches.First(x => { return x.IsExactMatch == true; }).ID;
			}
			else if (exactmatches > 1)
			{
				throw new ArgumentException(string.Format("Unable to assign value [{0}] to property [{1}]. [{2}] exact matches are found in the Cache", value, prop.Name, exactmatches));
			}
			else if (matches.Count() == 1)
			{
				return matches.First().ID;
			}

			return default;
		}

		/// <summary>
		/// Gets the xml of the spcific resolver 
		/// </summary>
		public virtual XElement ConfigurationXml
		{
			get
			{
				XElement root = new XElement("Resolver");

				// Written as "FullName, AssemblyName" so that ResolverCollection can recreate the
				// resolver with Type.GetType.
				root.Add(new XAttribute("class", GetType().FullName + ", " + GetType().Assembly.GetName().Name));

				foreach (string format in m_Formats)
				{
					root.Add(new XElement("Format", format));
				}

				return root;
			}
		}
	}
}
