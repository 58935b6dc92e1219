using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.JobEngine;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Connectivity.DataImport.Business.Tests
{
	/// <summary>The data import job reading a CSV file of accounts, behind a login.</summary>
	public class AccountImportJobTests
	{
		private const BindingFlags Any = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static;

		private sealed class Lines : TraceListener
		{
			public readonly List<string> All = new List<string>();
			public override void Write(string message) => All.Add(message);
			public override void WriteLine(string message) => All.Add(message);
		}

		[Fact]
		public void A_csv_of_three_accounts_writes_two_and_reports_the_one_without_a_last_name()
		{
			var portal = LoggedInPortal.Begin();
			// The database's tables and columns.
			LoggedInPortal.Rows("FROM INFORMATION_SCHEMA.COLUMNS", "TABLE_NAME, COLUMN_NAME, ORDINAL_POSITION", "tbw2Items", "Item_ID", 1L, "tbw2Items", "Item_BOID", 2L,
				"tbw2Items", "Item_Guid", 3L, "terpAccounts", "Account_ID", 1L, "terpAccounts", "Account_BOID", 2L, "terpAccounts", "Account_LastName", 3L, "terpAccounts", "Account_City", 4L);
			LoggedInPortal.Rows("FROM INFORMATION_SCHEMA.COLUMNS WHERE COLUMN_NAME LIKE '%Timestamp'", "TABLE_NAME, COLUMN_NAME, DATA_TYPE");
			portal.Application.Interactive = false;
			// As the client starts: its folder's assemblies join the item registry (classes and
			// IStartups), the login's definitions arrive and the start item opens.
			var registry = portal.Application.BusinessItems();
			foreach (var part in new[] { typeof(BusinessItem), typeof(Nortavex.BW2Client.Extensions.Services.BusinessItemTextService), typeof(Nortavex.Business.CurrencyCalculator),
				typeof(OblaTec.BusinessSuite.Accounts.Account), typeof(Nortavex.Business.Taxes.TaxCalculator), typeof(DataImportJobCommand) })
				typeof(BusinessItems).GetMethod("ExtractFile", Any).Invoke(registry, new object[] { part.Assembly.Location, 2, null });
			Definition(portal, portal.ConfigurationInfo.BusinessSolutionInfos, 90L, "0c5c1e6a-9f0d-4d43-9a56-2f1c8f0a0001",
				new Dictionary<string, object> { ["Type"] = (byte)0, ["ManagingPortalGUID"] = "", ["Name"] = "Business" });
			var accountGuid = Nortavex.Business.Constants.Accounts.Objects.Account.Guid;
			Definition(portal, portal.ConfigurationInfo.BusinessObjectInfos, 91L, accountGuid,
				new Dictionary<string, object>
				{
					["BusinessSolutionGUID"] = "0c5c1e6a-9f0d-4d43-9a56-2f1c8f0a0001", ["BrowserClass"] = "",
					["CacheDefaultFormatShort"] = "[Account_LastName]", ["CacheDefaultFormatMedium"] = "[Account_LastName]", ["CacheDefaultFormatLong"] = "[Account_LastName]",
					["CachedProperties"] = "Account_LastName", ["CacheFilter"] = "", ["Code"] = "ACCOUNTS", ["ItemTables"] = "terpAccounts", ["Type"] = (byte)1, ["LockMethod"] = (byte)1,
				},
				Properties(("Account_ID", "bigint", false), ("Account_BOID", "int", false), ("Account_LastName", "nvarchar", true), ("Account_City", "nvarchar", false)));
			// The licence message of the login (no module leases).
			var licence = new MemoryStream();
			new LicenseInfo().Serialize(new BinaryWriter(licence), LicenseInfo.SerializationTag.ObjectMapping);
			licence.Position = 0;
			ClientLicenseChecker.Initialize(new BinaryReader(licence));
			portal.Application.StartItem = (BusinessItem)typeof(LoginItem).GetConstructors(Any).Single().Invoke(new object[] { portal.Application });

			var folder = Path.Combine(Path.GetTempPath(), "accounts-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			File.WriteAllText(Path.Combine(folder, "accounts.csv"), "Account_LastName;Account_City\r\nMuster;Bern\r\n;Basel\r\nMeier;Chur\r\n");
			var config = new XElement("DataImport", new XElement("Import", new XAttribute("name", "Accounts"),
				new XElement("CreateUpdateOption", "CreateAlways"), new XElement("BatchSize", 10),
				new XElement("Reader", new XAttribute("name", "File"), new XAttribute("class", typeof(TextFileReader).AssemblyQualifiedName), new XElement("PathSelector", new XElement("Folder", folder), new XElement("IncludeFiles", "*.csv"))),
				new XElement("Conversion", new XAttribute("name", "CSV"), new XAttribute("class", typeof(CSVConversion).AssemblyQualifiedName)),
				new XElement("Gateway", new XAttribute("name", "Accounts"), new XAttribute("class", typeof(AccountsGateway).AssemblyQualifiedName))));
			// The portal's items (the job engine's objects, its status and icon dimensions).
			LoggedInPortal.Rows("FROM tbw2Items WHERE Item_Guid", "Item_ID, Item_BOID", 92L, 93L);
			// The job engine's entry of this run, running.
			LoggedInPortal.Known(JobStatus.GUID.Running, 94L);
			LoggedInPortal.Rows("FROM terpJobEngineEntries WHERE JobEngineEntry_ID", "JobEngineEntry_Status_Dimension_ID", 94L);
			var job = new DataImportJobCommand();
			job.Init(portal, 1, 1, "", false, "", new NameValueCollection { ["DataImportConfig"] = config.ToString() });
			var log = new Lines();
			Tracker.ts.Switch.Level = SourceLevels.All;
			Tracker.ts.Listeners.Add(log);
			try
			{
				job.Execute();
			}
			finally
			{
				Tracker.ts.Listeners.Remove(log);
			}

			Assert.Equal(JobCommandBase.ResultCode.Completed, job.Status);
			Assert.Equal(2, LoggedInPortal.Statements.Count(s => s.StartsWith("SQL INSERT INTO terpAccounts ( Account_ID, Account_BOID, Account_LastName, Account_City )")));
			Assert.Contains(log.All, l => l.Contains("DataMissing: Account_LastName"));
		}

		/// <summary>
		/// A definition as the login's cache update reads it: the stream's tables (main values, then the
		/// property table) handed to the collection's own reader.
		/// </summary>
		private static void Definition(Portal portal, object infos, long id, string guid, Dictionary<string, object> values, Table properties = null)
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

		private static Table Properties(params (string Name, string SqlType, bool Required)[] properties)
		{
			var t = new Table();
			foreach (var c in new[] { "PropertyName", "Table", "SQLDatatype", "Default", "Min", "Max", "BrowseGUID", "ValidationRuleSQL", "UpdateParent", "Tag1", "Tag2", "Tag3", "Description", "Read", "Write" })
				t.Columns.Add(c, DataTypeEnum.tString);
			t.Columns.Add("RequiresValue", DataTypeEnum.tBoolean);
			foreach (var p in properties)
			{
				t.Rows.Add(1);
				var r = t.RowCount - 1;
				t.SetValue(r, "PropertyName", p.Name);
				t.SetValue(r, "Table", "terpAccounts");
				t.SetValue(r, "SQLDatatype", p.SqlType);
				t.SetValue(r, "RequiresValue", p.Required);
			}
			return t;
		}
	}
}
