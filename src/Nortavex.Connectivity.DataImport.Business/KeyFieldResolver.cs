/*
 * Abstract base for resolvers that find items by the values of one or more key fields. It keeps
 * the ordered list of field names and writes it back as XML configuration. Its per-property
 * ResolveID passes a single value to the abstract array-based ResolveID. Subclasses supply storage
 * and lookup through Initialize, ResolveID and RegisterItem.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// This abstract class provides generic behavior for simple key fields based resolvers like the table resolver
	/// </summary>
	public abstract class KeyFieldResolver : IGatewayResolver
	{
		/// <summary>
		/// Values given to ResolveID and RegisterItem are matched to these fields by position.
		/// </summary>
		protected string[] m_Fields;

		public abstract void Initialize();

		public abstract ItemUniqueId ResolveID(string[] values);

		public abstract bool RegisterItem(ItemUniqueId id, string[] values);

		public abstract bool RegisterItem(BusinessItem item);

		public KeyFieldResolver(string field)
		{
			if (string.IsNullOrEmpty(field))
			{
				throw new ArgumentException("KeyField resolver requires the field to be non-empty");
			}

			m_Fields = new string[] { field };
		}

		public IEnumerable<string> KeyFields
		{
			get
			{
				return m_Fields;
			}
		}

		public KeyFieldResolver(IEnumerable<string> fields)
		{
			if (fields == null)
			{
				throw new ArgumentNullException("KeyField resolver the field enumerator to be not null");
			}

			m_Fields = fields.ToArray();

			// An empty sequence of fields is rejected.
			if (m_Fields == null || m_Fields.Length == 0)
			{
				throw new ArgumentException("KeyField resolver requires at least one field");
			}
		}

		public KeyFieldResolver(XElement config)
		{
			// Field names are taken from the Field child elements, in document order.
			m_Fields = config.Elements("Field").Select(field => field.Value).ToArray();
		}

		public void AddKeyField(string field)
		{
			// The new field is appended last, so values for it must come last too.
			Array.Resize(ref m_Fields, m_Fields.Length + 1);
			m_Fields[m_Fields.Length - 1] = field;
		}

		public virtual XElement ConfigurationXml
		{
			get
			{
				XElement root = new XElement("ItemResolver", new XAttribute("name", "KeyFieldResolver"));
				root.Add(new XAttribute("class", GetType().FullName + ", " + GetType().Assembly.GetName().Name));

				foreach (string field in m_Fields)
				{
					root.Add(new XElement("Field", field));
				}

				return root;
			}
		}

		public virtual bool RegisterItem(long id, string[] values)
		{
			return RegisterItem(new ItemUniqueId(id), values);
		}

		public void ResolveID(BusinessItem bItem, PropertyInfo prop, string value)
		{
			// The single value is resolved against the first key field only.
			ItemUniqueId itemId = ResolveID(new string[] { value });

			if (itemId != null)
			{
				// A numeric id is assigned when there is one. Otherwise a ResolveID wrapper
				// carrying boid and guid is assigned.
				if (itemId.Id != 0)
				{
					bItem.Properties[prop.Name].Value = itemId.Id;
				}
				else if (itemId.Guid != null)
				{
					bItem.Properties[prop.Name].Value = new OblaTec.BW2Browser.BusinessObjects.ResolveID(new Nortavex.ObjectModel.ItemUniqueId(itemId.Id, itemId.Boid, itemId.Guid));
				}
				else
				{
					throw new InvalidOperationException($"Failed to assign value [{value}] to property [{prop.Name}]. ItemUniqueId has neither id nor guid.");
				}
			}
			else
			{
				// A null result means no item matched the value.
				throw new ArgumentException($"Unable to assign value [{value}] to property [{prop.Name}]. The value cannot be resolved to an id.");
			}
		}
	}
}
