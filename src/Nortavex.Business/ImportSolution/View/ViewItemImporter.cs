/*
 * Imports view items from a binary stream by queuing SQL on a DBScript instead of running it
 * directly. Import reads the format version, builds the import context and loads existing items
 * keyed by GUID. Merge then inserts unknown GUIDs into the item table and each data table, and
 * updates known ones unless they are marked overridden. It deletes existing items absent from the
 * import. Reference columns are first written as 0 and set later by statements handed to the
 * reference resolver. The script's integer items count inserted, updated and deleted items.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Globalization;
using System.Linq;

using OblaTec.BW2Browser;
using static OblaTec.BW2Browser.BusinessObjects.BusinessProperty;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;

using Nortavex.BW2Client.Extensions.ImportSolution;
using Nortavex.BW2Client.Extensions;

using Microsoft.VisualBasic;

namespace Nortavex.Business.ImportSolution.View
{
	public class ViewItemImporter : IBusinessItemImporter
	{
		private const string ImportItemsInserted = "ImportItemsInserted";
		private const string ImportItemsUpdated = "ImportItemsUpdated";
		private const string ImportItemsDeleted = "ImportItemsDeleted";
        
		public void Import(DBScript script, BinaryReader reader, IReferenceResolver referenceResolver)
		{
			int version = reader.ReadInt32();
			// Versions above 3 are rejected; the version is passed to the context, which reads the
			// rest of the stream.
			if (version > 3)
				throw new OblaTec.BW2Global.BW2SecurityException("Version not yet supported");

		 	var context = new ViewItemImportContext(script.Portal, reader, version, referenceResolver);

			string sql = script.Portal.ReplaceSQL(context.SelectSQL, true, context.ExportData);
			// Existing rows are keyed by Item_Guid, so matching against the import uses GUIDs, not
			// database IDs.
			var rows = Enumerable.ToDictionary(script.Portal.GetTableNoCacheUpdate(sql).GetTableRows(), r => r["Item_Guid"].ToString());
			
			Merge(script, context, rows);
		}

		//Merge table by table
		//row by row
		//field by field
		void Merge(DBScript script, ViewItemImportContext context, IDictionary<string, ITableRow> rows)
		{
			var importRows = Enumerable.ToDictionary(context.ItemsTable.GetTableRows(), r => r["Item_Guid"].ToString());
			// Maps each Item_ID in the imported data to its GUID so references can later be
			// resolved by GUID in this database.
			var guids = Enumerable.ToDictionary(context.GuidsTable.GetTableRows(), r => Convert.ToInt64(r["Item_ID"]), r => r["Item_Guid"].ToString());

			// Table, ID-field and BOID-field lists are comma-separated and paired by position. For
			// example, tables "A,B" with ID fields "A_ID,B_ID" pair A with A_ID. A shorter field
			// list makes the index lookup below throw.
			var idFields = Enumerable.Select(context.IdFieldNames.Split(','), (item, index) => new { item, index })
				.ToDictionary(i => i.index, i => i.item);
			var boidFields = Enumerable.Select(context.BoidFieldNames.Split(','), (item, index) => new { item, index })
				.ToDictionary(i => i.index, i => i.item);
			var tables = Enumerable.ToList(context.TableNames.Split(',').Select((item, index) => new { TableName = item, IdFieldName = idFields[index], BoidFieldName = boidFields[index] }));
			// Key columns are left out of the value lists because inserts take them from tbw2Items
			// and updates must not change them.
			var exceptColumns = Enumerable.Concat(idFields.Values, boidFields.Values).ToHashSet();
			// context.Fields maps column name to table name; the lookup groups each table's data
			// columns.
			var tableColumns = Enumerable.Where(context.Fields, i => !exceptColumns.Contains(i.Key))
				.ToLookup(i => i.Value, i => i.Key);
			// Any data column ending in _ID or _BOID is treated as a reference to another item.
			var referenceTableColumns = Enumerable.SelectMany(tableColumns, i => i.Select(s => new { name = s, table = i.Key }))
				.Where(i => i.name.EndsWith("_ID") || i.name.EndsWith("_BOID"))
				.ToLookup(i => i.table, i => i.name);
			
			foreach (var importRow in importRows)
			{
				ITableRow existingRow;
				bool isInsert = !rows.TryGetValue(importRow.Key, out existingRow);
				if (isInsert)
				{
					script.set_IntegerItem(ImportItemsInserted, script.get_IntegerItem(ImportItemsInserted) + 1);
					// The tbw2Items row is queued first so the per-table inserts can select its
					// Item_ID and Item_BOID by GUID.
					script.AddSQL(@"
INSERT INTO tbw2Items (Item_Guid, Item_BOID, Item_Creation_Session_ID, Item_Mutation_Session_ID)
VALUES (@1, @2, @3, @4)",
					importRow.Key, context.BusinessObjectInfo.ID, script.Portal.SessionID, script.Portal.SessionID);
				}
				else
				{
					// Overridden items are skipped whole: not updated, not counted, and also
					// spared from deletion below.
					if (context.OverriddenItemGuids.Contains(importRow.Key))
					{
						continue;
					}
					script.set_IntegerItem(ImportItemsUpdated, script.get_IntegerItem(ImportItemsUpdated) + 1);
				}
				foreach (var table in tables)
				{
					var columns = tableColumns[table.TableName].ToList();
					var referencedColumns = referenceTableColumns[table.TableName].ToHashSet();
					string tableSql = null;
					if (isInsert)
					{
						var insertColumns = string.Join("," + Environment.NewLine + "    ", columns);
						var insertColumnValues = string.Join("," + Environment.NewLine + "    ",
							columns.Select(i => GetColumnValue(script.Portal, context.BusinessObjectInfo, importRow.Value, i, referencedColumns)));

						tableSql = $@"
INSERT INTO {table.TableName} (
    {table.IdFieldName}, 
    {table.BoidFieldName}, 
    {insertColumns})
SELECT 
    Item_ID, 
    Item_BOID, 
    {insertColumnValues}
FROM tbw2Items
WHERE Item_ID = {GetItemIdSQL(importRow.Key)}";
					}
					else
					{
						var updateSetCommands = string.Join("," + Environment.NewLine + "    ", 
							columns.Select(c => c + " = " + GetColumnValue(script.Portal, context.BusinessObjectInfo, importRow.Value, c, referencedColumns)));

						tableSql = $@"
UPDATE {table.TableName}
SET 
    {updateSetCommands}
WHERE {table.IdFieldName} = {GetItemIdSQL(importRow.Key)}";
					}
					script.AddSQL(tableSql);
					// The script timeout grows by 1000 for each queued table statement.
					script.Timeout += 1000;

					if (referencedColumns.Any())
					{
						// Each reference column is set to the referenced item's ID, resolved by
						// GUID where possible, in a separate statement queued on the resolver.
						var referenceSetCommands = string.Join("," + Environment.NewLine + "    ", referencedColumns.Select(c => GetReferencedItemIdSQL(c, importRow.Value, guids)));
						var referenceSql = $@"
UPDATE {table.TableName}
SET 
    {referenceSetCommands}
WHERE {table.IdFieldName} = {GetItemIdSQL(importRow.Key)}";

						context.ReferenceResolver.AddItem(referenceSql);
					}
				}
				// A new item's ID is not known yet, so it is looked up by GUID in SQL; an existing
				// item uses its loaded ID.
				var itemIdArgument = isInsert ? GetItemIdSQL(importRow.Key) : Convert.ToInt64(existingRow["Item_ID"]).ToString();
				script.AddWriteMutation(itemIdArgument, context.BusinessObjectInfo.ID);
			}

			foreach (var existingRow in rows)
			{
				if (!importRows.ContainsKey(existingRow.Key) && !context.OverriddenItemGuids.Contains(existingRow.Key))
				{
					script.set_IntegerItem(ImportItemsDeleted, script.get_IntegerItem(ImportItemsDeleted) + 1);
					var id = Convert.ToInt64(existingRow.Value["Item_ID"]);
					script.AddDeleteItemUnchecked(id, context.BusinessObjectInfo);
					script.Timeout += 1000;
					// Views whose parent is the deleted view get their parent reference cleared.
					context.ReferenceResolver.AddItem($@"
UPDATE terpViews 
SET View_Parent_View_ID = NULL
WHERE View_Parent_View_ID = {id}");
				}
			}
		}

		private string GetColumnValue(Portal portal, BusinessObjectInfo info, ITableRow row, string name, HashSet<string> referencedColumns)
		{
			// Reference columns get a 0 here; the deferred reference update writes their real
			// value.
			if (referencedColumns.Contains(name))
			{
				//Will be replaced with final value later
				return $"{0}";
			}
			var value = row[name];
			if (value == null)
			{
				return "NULL";
			}
			var propertyInfo = info.PropertyInfos[name];
			switch (propertyInfo.DataType)
			{
				case BusinessPropertyDataTypeEnum.tDecimal:
					return Convert.ToDecimal(value).ToString(CultureInfo.InvariantCulture);
				case BusinessPropertyDataTypeEnum.tBoolean:
					return Convert.ToBoolean(value) ? "1" : "0";
				case BusinessPropertyDataTypeEnum.tDate:
					DateTime dt = Convert.ToDateTime(value);
					// The default DateTime is stored as NULL instead of a timestamp.
					return dt == default(DateTime) ? "NULL" : portal.DBHelper.GetTimeStamp(dt, DateFormat.GeneralDate);
				case BusinessPropertyDataTypeEnum.tString:
					// Single quotes are doubled for SQL, so O'Hara becomes 'O''Hara'.
					return "'" + value.ToString().Replace("'", "''") + "'";
				case BusinessPropertyDataTypeEnum.tGUID:
					Guid guid;
					// A value that does not parse as a GUID is stored as NULL.
					if (!Guid.TryParse(value.ToString(), out guid))
					{
						return "NULL";
					}
					return $"'{guid}'";
				case BusinessPropertyDataTypeEnum.tInteger:
					return value.ToString();
				default:
					throw new NotSupportedException($"The type [{propertyInfo.DataType}] of data is not supported for import of Views!");
			}
		}
		private string GetItemIdSQL(string guid)
		{
			return $"(SELECT Item_ID FROM tbw2Items WHERE Item_Guid = '{guid?.Replace("'", "''")}')";
		}
		private string GetReferencedItemIdSQL(string referencedColumnName, ITableRow row, IDictionary<long, string> guids)
		{
			var referenceId = Convert.ToInt64(row[referencedColumnName]);
			// Zero becomes NULL. An ID found in the imported GUID map becomes a subquery by that
			// GUID, and any other ID is kept as the raw number.
			var argument = referenceId == 0 ? "NULL" : referenceId.ToString();
			string referencedGuid;
			if (guids.TryGetValue(referenceId, out referencedGuid))
			{
				argument = GetItemIdSQL(referencedGuid);
			}
			return $"{referencedColumnName} = {argument}";
		}
	}
}
