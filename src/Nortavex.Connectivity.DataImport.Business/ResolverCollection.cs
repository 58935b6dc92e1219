using System;
using System.Xml.Linq;
using System.Collections.Generic;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// This class provides storage for specific resolvers to specific property paths
	/// </summary>
	public class ResolverCollection : IGatewayResolver
	{
		private List<IGatewayResolver> m_Resolvers;
		/// <summary>
		/// Maps a property name to a position in m_Resolvers, so one resolver instance can serve
		/// several properties.
		/// </summary>
		private Dictionary<string, int> m_PropertyResolverIndexes;

		public ResolverCollection()
		{
			m_Resolvers = new List<IGatewayResolver>();
			m_PropertyResolverIndexes = new Dictionary<string, int>();
		}

		public ResolverCollection(XElement config) : this()
		{
			foreach (XElement resolverElement in config.Elements("Resolver"))
			{
				XAttribute pathAttribute = resolverElement.Attribute("path");

				if (pathAttribute == null || string.IsNullOrEmpty(pathAttribute.Value))
				{
					throw new ArgumentException("Property element should have a non-empty path");
				}

				XAttribute classAttribute = resolverElement.Attribute("class");

				if (classAttribute == null || string.IsNullOrEmpty(classAttribute.Value))
				{
					throw new ArgumentException("Property element should have a non-empty class");
				}

				Type type = Type.GetType(classAttribute.Value);

				// The check runs only in debug builds; in release a null type makes CreateInstance
				// throw.
				System.Diagnostics.Debug.Assert(type != null, $"Type resolution error: {classAttribute.Value}");

				try
				{
					// Each resolver type needs a constructor that takes its XElement
					// configuration.
					IGatewayResolver res = (IGatewayResolver)Activator.CreateInstance(type, resolverElement);

					this.Add(pathAttribute.Value, res);
				}
				catch (System.Reflection.TargetInvocationException e)
				{
					if (e.InnerException != null)
					{
						// Rethrows the constructor's own exception so configuration errors are not
						// hidden inside the reflection wrapper.
						throw e.InnerException;
					}
					else
					{
						throw;
					}
				}
			}
		}

		public void Add(string path, IGatewayResolver resolver)
		{
			// We control only currently requested targets - \tbw2Contacts\tbw2PostalAddress...
			// We make check here, because in the future we may provide full support for all objects and properties
			string currPropName = PathToPropertyName(path);

			if (currPropName == null)
			{
				throw new NotImplementedException("Only resolvers for single properties are supported in this version");
			}

			// Each property may have only one resolver; a duplicate path throws.
			if (m_PropertyResolverIndexes.ContainsKey(currPropName))
			{
				throw new ArgumentException($"Resolver for property {currPropName} already exists");
			}

			int index = 0;
			// Try to find resolver already referenced in m_Resolvers list
			for (; index < m_Resolvers.Count; index++)
			{
				// Compares by reference so that the same instance is stored once and shared by
				// index.
				if ((object)resolver == (object)m_Resolvers[index])
				{
					// Add resolverindex for this path
					m_PropertyResolverIndexes.Add(currPropName, index);
					break;
				}
			}

			if (index == m_Resolvers.Count)
			{
				m_Resolvers.Add(resolver);
				m_PropertyResolverIndexes.Add(currPropName, index);
			}
		}

		public bool Contains(string path)
		{
			string propName = PathToPropertyName(path);
			return (propName != null && m_PropertyResolverIndexes.ContainsKey(propName)) ? true : false;
		}

		protected IGatewayResolver GetResolverForProperty(string propertyName)
		{
			int index = -1;

			if (m_PropertyResolverIndexes.ContainsKey(propertyName))
			{
				index = m_PropertyResolverIndexes[propertyName];
			}
			else if (m_PropertyResolverIndexes.ContainsKey("*"))
			{
				index = m_PropertyResolverIndexes["*"];
			}

			if (index < 0)
			{
				throw new ApplicationException($"No resolver matches property name [{propertyName}]");
			}

			return m_Resolvers[index];
		}

		public virtual void ResolveID(BusinessItem bItem, PropertyInfo prop, string value)
		{
			// Let the specific resolver for the given item and property to resolve the given value as id
			GetResolverForProperty(prop.Name).ResolveID(bItem, prop, value);
		}

		private string PathToPropertyName(string path)
		{
			string currPropName = null;

			// Only paths of the form "/[@Name]" with no spaces are accepted; "/[@Product_Unit_ID]"
			// gives "Product_Unit_ID", and anything else gives null.
			if (path.StartsWith(@"/[@") && path.EndsWith(@"]") && path.IndexOf(' ') < 0)
			{
				// We control only currently requested targets - \tbw2Contacts\tbw2PostalAddress...
				// We make check here, because in the future we may provide full support for all objects and properties
				currPropName = path.Substring(3, path.Length - 4);
			}

			return currPropName;
		}

		public XElement ConfigurationXml
		{
			get
			{
				XElement root = new XElement("Resolvers");

				foreach (KeyValuePair<string, int> entry in m_PropertyResolverIndexes)
				{
					IGatewayResolver resolver = m_Resolvers[entry.Value];
					XElement config = resolver.ConfigurationXml;

					// Turns the property name back into the path form that the constructor parses.
					config.Add(new XAttribute("path", "/[@" + entry.Key + "]"));

					if (config.Attribute("class") == null)
					{
						config.Add(new XAttribute("class", resolver.GetType().FullName + ", " + resolver.GetType().Assembly.GetName().Name));
					}

					// Renamed to Resolver so the configuration can be read again by the XElement
					// constructor.
					config.Name = "Resolver";

					root.Add(config);
				}

				return root;
			}
		}
	}
}
