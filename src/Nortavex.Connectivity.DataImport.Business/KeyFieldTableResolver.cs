using System;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;

namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// This resolver can resolve ids for cases when exact match based on string/text fields is required
	/// </summary>
	public class KeyFieldTableResolver : KeyFieldResolver
	{
		protected OblaTec.BW2Browser.Portal m_Portal;
		protected Table m_ExistingItemsTable;
		protected List<long> m_ChangeList = new List<long>();

		public KeyFieldTableResolver(Portal p, string field) : base(field)
		{
			this.m_Portal = p;
		}

		public KeyFieldTableResolver(Portal p, IEnumerable<string> fields) : base(fields)
		{
			this.m_Portal = p;
		}

		public KeyFieldTableResolver(XElement config) : base(config)
		{
			m_Portal = Portal.CurrentInstance;
		}

		public override ItemUniqueId ResolveID(string[] values)
		{
			// The lookup table is loaded lazily on first use and is not refreshed afterwards.
			if (m_ExistingItemsTable == null)
			{
				Initialize();
			}

			ItemUniqueId result = null;

			// A single value is matched only against the first key field, even when more fields
			// are configured.
			if (values.Length == 1)
			{
				if (string.IsNullOrEmpty(values[0]))
				{
					throw new ArgumentException("Table resolver requires at least one non-empty field to resolve id");
				}

				// First, we try a shortcut, based on the first field,
				// if it is not an exact match, we make search by all fields
				// This can also work for case changing vendor/supplier names 
				int row = m_ExistingItemsTable.GetRowIndex(values[0], m_Fields[0]);

				if (row >= 0)
				{
					result = CreateItemUniqueIdFromRow(row);
				}
			}
			else
			{
				// Filter the table, using all specified filter
				for (int i = 0; i < values.Length; i++)
				{
					// Values pair with m_Fields by position, and the table filters are shared
					// state that must be cleared before the method returns.
					m_ExistingItemsTable.Filters.Add(m_ExistingItemsTable.Columns.get_Column(m_Fields[i]).Index, FilterOperator.equal, values[i], false, false);
				}

				m_ExistingItemsTable.Filters.Filter();

				// If there are any rows after the filter loop through and examine the matching item id
				if (m_ExistingItemsTable.RowCount > 0)
				{
					// When several rows match, the first filtered row is used.
					result = CreateItemUniqueIdFromRow(0 /*row is 0 because it is filtered*/);
				}

				// Clear the filter from the table
				m_ExistingItemsTable.Filters.Clear();
				m_ExistingItemsTable.Filters.Filter();
			}

			return result;
		}

		protected ItemUniqueId CreateItemUniqueIdFromRow(int row)
		{
			ItemUniqueId result = null;

			// We should not be here if the table has less than 1 row
			long id = Convert.ToInt64(m_ExistingItemsTable.GetValue(row, 0));
			long boid = (m_ExistingItemsTable.Columns["Item_BOID"]) ? Convert.ToInt64(m_ExistingItemsTable.GetValue(row, "Item_BOID")) : 0;
			string guid = (m_ExistingItemsTable.Columns["Item_Guid"]) ? Convert.ToString(m_ExistingItemsTable.GetValue(row, "Item_Guid")) : null;

			// If it has been updated, we mark this by setting the change flag to true
			if (m_ChangeList.Contains(id))
			{
				result = new ItemUniqueId(id, boid, guid, true);
			}
			else
			{
				result = new ItemUniqueId(id, boid, guid);
			}

			return result;
		}

		public override bool RegisterItem(BusinessItem item)
		{
			string[] values = new string[m_Fields.Length];

			for (int i = 0; i < m_Fields.Length; i++)
			{
				values[i] = Convert.ToString(item.Properties[m_Fields[i]].Value);
			}

			return RegisterItem(item.ID, item.BusinessObject.ID, item.GUID, values);
		}

		public override bool RegisterItem(ItemUniqueId id, string[] values)
		{
			return RegisterItem(id.Id, id.Boid, id.Guid, values);
		}

		protected bool RegisterItem(long id, long boid, string guid, string[] values)
		{
			// Exact match by the key fields preferably unique (one key), we control the insert/update by id not by fields.
			ItemUniqueId uniqueId = ResolveID(values);

			// If resolved to different id, then the resolution status is considered as "already Exist" <> 0 
			// also we can throw an exception, because some consistency has been broken
			if (uniqueId != null)
			{
				// Keys already registered under a different non-zero id violate uniqueness and
				// throw.
				if ((uniqueId.Id != id) && (id != 0))
				{
					throw new InvalidOperationException($"The given set of keys is already registered under a diffent id. Existing id [{uniqueId.Id}], new id [{id}]");
				}

				// If there is an update call (id != 0), we do not add the id to the change list, so we can continue using cache
				if (id == 0)
				{
					m_ChangeList.Add(uniqueId.Id);
				}

				return false;
			}

			// Unknown keys are appended to the in-memory table so later rows in the same import
			// resolve to this item without querying the database.
			m_ExistingItemsTable.Rows.Add(1);

			int row = m_ExistingItemsTable.RowCount - 1;

			// Register the fields with the new value
			for (int i = 0; i < m_Fields.Length; i++)
			{
				m_ExistingItemsTable.SetValue(row, m_Fields[i], values[i]);
			}

			// The id column is always the first in the table.
			m_ExistingItemsTable.SetValue(row, 0, id);

			if (m_ExistingItemsTable.Columns["Item_Guid"])
			{
				m_ExistingItemsTable.SetValue(row, "Item_Guid", guid);
			}

			if (m_ExistingItemsTable.Columns["Item_BOID"])
			{
				m_ExistingItemsTable.SetValue(row, "Item_BOID", boid);
			}

			return true;
		}

		public override void Initialize()
		{
			// The table is chosen by whichever table holds the first key field.
			string tableName = m_Portal.ConfigurationInfo.GetTableByColumn(m_Fields[0]);
			DatabaseTableInfo tableInfo = m_Portal.ConfigurationInfo.GetTableInfo(tableName);

			Initialize(tableName, tableInfo.IDColumn);
		}

		public void Initialize(string tableName, string iDColumn)
		{
			Initialize(tableName, iDColumn, null);
		}

		/// <summary>The restriction may name values as @1, @2... given in args.</summary>
		public void Initialize(string tableName, string IDColumn, string sqlRestriction, params object[] args)
		{
			StringBuilder query = new StringBuilder();

			// The id column must stay first, because rows are read and written by column index 0.
			query.Append("SELECT ").Append(IDColumn).Append(", Item_BOID, Item_Guid");

			foreach (string field in m_Fields)
			{
				query.Append(", ").Append(field);
			}

			query.AppendLine();
			query.Append("FROM ").AppendLine(tableName);
			query.Append("JOIN tbw2Items ON Item_ID = ").AppendLine(IDColumn);

			if (!string.IsNullOrEmpty(sqlRestriction))
			{
				query.Append(" WHERE ").Append(sqlRestriction);
			}

			if (args.Length == 0)
			{
				m_ExistingItemsTable = m_Portal.GetTableNoCacheUpdate(query.ToString());
			}
			else
			{
				using (OblaTec.BW2Browser.Database.DBScript dbs = m_Portal.CreateDBScript())
				{
					dbs.AutomaticCacheUpdate = false;
					dbs.AddSelect("items", query.ToString(), args);
					m_ExistingItemsTable = dbs.Execute().GetTable("items");
				}
			}
			// Reloading the table also forgets which items were flagged as changed.
			m_ChangeList.Clear();
		}

		public override XElement ConfigurationXml
		{
			get
			{
				XElement root = base.ConfigurationXml;

				root.Attribute("name").Value = "KeyFieldTableResolver";

				return root;
			}
		}

		public object GetValue(long id, string field)
		{
			int row = m_ExistingItemsTable.GetRowIndex(id, 0);

			if (row >= 0)
			{
				return m_ExistingItemsTable.GetValue(row, field);
			}

			return null;
		}
	}
}
