using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Tests
{
	/// <summary>
	/// What the client's start adds to the state a login leaves (LoggedInPortal), for jobs that create
	/// and save items: the database's columns, the item registry filled from the parts' assemblies (their
	/// classes and IStartups), the login's licence message and definitions, and the start item.
	/// </summary>
	internal static class ClientStart
	{
		private const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;
		public const string Solution = "0c5c1e6a-9f0d-4d43-9a56-2f1c8f0a0001";

		/// <summary>Columns as "table.column"; parts by a type of each assembly, in load order.</summary>
		public static Portal Run(string[] columns, LicenseState licence, params Type[] parts)
		{
			var portal = LoggedInPortal.Begin();
			LoggedInPortal.Rows("FROM INFORMATION_SCHEMA.COLUMNS", "TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION",
				columns.SelectMany((c, i) => new object[] { c.Split('.')[0], c.Split('.')[1], (long)i }).ToArray());
			LoggedInPortal.Rows("FROM INFORMATION_SCHEMA.COLUMNS WHERE COLUMN_NAME LIKE '%Timestamp'", "TABLE_NAME, COLUMN_NAME, DATA_TYPE");
			// The portal's items that the parts know by GUID (objects, dimensions, registry entries), as
			// the login's item cache holds them; any other GUID is found in the database.
			var known = (System.Collections.Hashtable)typeof(Portal).GetField("m_GUID2IDCache", Any).GetValue(portal);
			var id = 2000L;
			foreach (var f in typeof(Nortavex.Business.Constants).Assembly.GetTypes().Where(t => t.FullName.StartsWith("Nortavex.Business.Constants+"))
				.SelectMany(t => t.GetFields(BindingFlags.Public | BindingFlags.Static)).Where(f => typeof(Nortavex.Business.Constants.Info).IsAssignableFrom(f.FieldType)))
			{
				var guid = ((Nortavex.Business.Constants.Info)f.GetValue(null)).Guid;
				typeof(Portal).GetMethod("SetItemCache", Any).Invoke(portal, new object[] { known.ContainsKey(guid) ? known[guid] : id++, 89L, guid });
			}
			LoggedInPortal.Rows("FROM tbw2Items WHERE Item_Guid", "Item_ID, Item_BOID", 92L, 93L);
			portal.Application.Interactive = false;
			// The caches the login loads from the portal's data (hot keys, overrides, object group members).
			typeof(Portal).GetMethod("LoadCacheBasedData", Any).Invoke(portal, null);
			foreach (var part in parts)
				typeof(BusinessItems).GetMethod("ExtractFile", Any).Invoke(portal.Application.BusinessItems(), new object[] { part.Assembly.Location, 2, null });
			// The login's time zone conversion (none configured: dates are saved as they are).
			var timeZones = new OblaTec.BW2Browser.TimeZoneConversion.TimeZoneConverter();
			timeZones.GetType().GetMethod("Initialize", Any).Invoke(timeZones, new object[] { portal });
			LoggedInPortal.SetField(portal, "m_TimezoneConversion", timeZones);
			Definition(portal.ConfigurationInfo.BusinessSolutionInfos, 90L, Solution,
				new Dictionary<string, object> { ["Type"] = (byte)0, ["ManagingPortalGUID"] = "", ["Name"] = "Business" });
			// The server's licence message: its state, no module leases.
			var info = new MemoryStream();
			new LicenseInfo().Serialize(new BinaryWriter(info), LicenseInfo.SerializationTag.Info);
			var message = new MemoryStream();
			new LicenseInfo().Serialize(new BinaryWriter(message), LicenseInfo.SerializationTag.Info | LicenseInfo.SerializationTag.ObjectMapping);
			var bytes = message.ToArray();
			BitConverter.GetBytes((int)licence).CopyTo(bytes, info.Length - 8);
			ClientLicenseChecker.Initialize(new BinaryReader(new MemoryStream(bytes)));
			portal.Application.StartItem = (BusinessItem)typeof(LoginItem).GetConstructors(Any).Single().Invoke(new object[] { portal.Application });
			return portal;
		}

		/// <summary>
		/// A business object of the solution, as the login's cache update reads it; a property named
		/// "table.column" is of that table, the others of the given one. The third property, if any, is its text.
		/// </summary>
		public static void BusinessObject(long id, string guid, string browserClass, string table, params (string Name, string SqlType, bool Required)[] properties)
		{
			Define(id, guid, browserClass, table, properties.Length > 2 ? properties[2].Name : "", properties);
		}

		private static void Define(long id, string guid, string browserClass, string table, string text, (string Name, string SqlType, bool Required)[] properties)
		{
			var t = new Table();
			foreach (var c in new[] { "PropertyName", "Table", "SQLDatatype", "Default", "Min", "Max", "BrowseGUID", "ValidationRuleSQL", "UpdateParent", "Tag1", "Tag2", "Tag3", "Description", "Read", "Write" })
				t.Columns.Add(c, DataTypeEnum.tString);
			t.Columns.Add("RequiresValue", DataTypeEnum.tBoolean);
			foreach (var p in properties)
			{
				t.Rows.Add(1);
				var r = t.RowCount - 1;
				t.SetValue(r, "PropertyName", p.Name.Split('.').Last());
				t.SetValue(r, "Table", p.Name.Contains(".") ? p.Name.Split('.')[0] : table);
				t.SetValue(r, "SQLDatatype", p.SqlType);
				t.SetValue(r, "RequiresValue", p.Required);
			}
			var format = text == "" || text.Contains(";") ? "" : "[" + text + "]";
			Definition(Portal.CurrentInstance.ConfigurationInfo.BusinessObjectInfos, id, guid, new Dictionary<string, object>
			{
				["BusinessSolutionGUID"] = Solution, ["BrowserClass"] = browserClass, ["CacheDefaultFormatShort"] = format, ["CacheDefaultFormatMedium"] = format,
				["CacheDefaultFormatLong"] = format, ["CachedProperties"] = text, ["CacheFilter"] = "", ["Code"] = table, ["CaptionKey"] = table, ["ItemTables"] = table, ["Type"] = (byte)1, ["LockMethod"] = (byte)1,
			}, t);
		}

		/// <summary>A business object whose items the login's cache holds: their GUID and the given properties of its table.</summary>
		public static void CachedObject(long id, string guid, string table, params string[] cached)
		{
			Define(id, guid, "", table, "Item_Guid;" + string.Join(";", cached), cached.Select(n => (n, "nvarchar", false)).ToArray());
		}

		/// <summary>A group of business objects; the objects defined after it with BusinessObject that it names are its members.</summary>
		public static void Group(long id, string guid, string code, params string[] members)
		{
			foreach (var m in members)
				Groups[m] = guid;
			// The group is an item of the portal's object group object, as the login's item cache holds it.
			var portal = Portal.CurrentInstance;
			typeof(Portal).GetMethod("SetItemCache", Any).Invoke(portal, new object[] { id, portal.GetItemIDbyGUID("957f6f11-c47e-4237-aab4-8cf31318fd22"), guid });
			Definition(Portal.CurrentInstance.ConfigurationInfo.BusinessObjectGroupInfos, id, guid, new Dictionary<string, object> { ["Code"] = code });
		}

		private static readonly Dictionary<string, string> Groups = new Dictionary<string, string>();

		/// <summary>Form layouts of the business objects defined after they are given here, by object GUID.</summary>
		public static readonly Dictionary<string, byte[]> Layouts = new Dictionary<string, byte[]>();

		/// <summary>
		/// A definition as the login's cache update reads it: the stream's tables (main values, then the
		/// property table) handed to the collection's own reader.
		/// </summary>
		private static void Definition(object infos, long id, string guid, Dictionary<string, object> values, Table properties = null)
		{
			var main = new Table();
			foreach (var v in values)
				main.Columns.Add(v.Key, v.Value is byte ? DataTypeEnum.tByte : DataTypeEnum.tString);
			main.Rows.Add(1);
			foreach (var v in values)
				main.SetValue(0, v.Key, v.Value);
			var second = new Table();
			second.Columns.Add("TableProperties", DataTypeEnum.tByteArray);
			second.Rows.Add(1);
			second.SetValue(0, "TableProperties", properties?.GetBytes());
			if (Layouts.ContainsKey(guid))
			{
				second.Columns.Add("Layout", DataTypeEnum.tByteArray);
				second.SetValue(0, "Layout", Layouts[guid]);
			}
			if (Groups.ContainsKey(guid))
			{
				var groups = new Table();
				groups.Columns.Add("CG_GUID", DataTypeEnum.tString);
				groups.Rows.Add(1);
				groups.SetValue(0, "CG_GUID", Groups[guid]);
				second.Columns.Add("TableContentGroups", DataTypeEnum.tByteArray);
				second.SetValue(0, "TableContentGroups", groups.GetBytes());
			}
			var stream = new MemoryStream();
			var bw = new BinaryWriter(stream);
			foreach (var t in new[] { main, second, null, null, null, null })
			{
				bw.Write(t == null ? 0 : 1);
				if (t == null)
					continue;
				bw.Write(0);
				t.WriteToBinaryWriter(bw);
			}
			stream.Position = 0;
			infos.GetType().GetMethods(Any).Single(m => m.Name == "Update" && m.GetParameters().Length == 5)
				.Invoke(infos, new object[] { id, guid, 1L, new BinaryReader(stream), true });
		}
	}
}
