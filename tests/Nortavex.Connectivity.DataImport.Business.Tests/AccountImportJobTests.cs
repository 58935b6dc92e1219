/*
 * Runs the data import job over a CSV of three accounts after a fake client login. The test sets
 * up the account business object and a folder holding the CSV, and it builds the import
 * configuration from a reader, a CSV conversion and the accounts gateway. The job's running status
 * is supplied through the portal fakes. The job's trace output is captured while it runs, and
 * afterwards the test checks the job status, the INSERT statements and the logged error.
 */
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
		/// <summary>
		/// It collects every message written to the trace source, whether through Write or
		/// WriteLine.
		/// </summary>
		private sealed class Lines : TraceListener
		{
			public readonly List<string> All = new List<string>();
			public override void Write(string message) => All.Add(message);
			public override void WriteLine(string message) => All.Add(message);
		}

		[Fact]
		public void A_csv_of_three_accounts_writes_two_and_reports_the_one_without_a_last_name()
		{
			var portal = ClientStart.Run(new[] { "tbw2Items.Item_ID", "tbw2Items.Item_BOID", "tbw2Items.Item_Guid", "terpAccounts.Account_ID", "terpAccounts.Account_BOID",
				"terpAccounts.Account_LastName", "terpAccounts.Account_City" }, LicenseState.Unknown, typeof(BusinessItem), typeof(Nortavex.BW2Client.Extensions.Services.BusinessItemTextService),
				typeof(Nortavex.Business.CurrencyCalculator), typeof(OblaTec.BusinessSuite.Accounts.Account), typeof(Nortavex.Business.Taxes.TaxCalculator), typeof(DataImportJobCommand));
			// Account_LastName is the only field given true, and the row without a last name is
			// the one reported.
			ClientStart.BusinessObject(91L, Nortavex.Business.Constants.Accounts.Objects.Account.Guid, "", "terpAccounts",
				("Account_ID", "bigint", false), ("Account_BOID", "int", false), ("Account_LastName", "nvarchar", true), ("Account_City", "nvarchar", false));

			var folder = Path.Combine(Path.GetTempPath(), "accounts-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(folder);
			// The file is separated by semicolons and starts with a header row. Its middle row has
			// an empty last name.
			File.WriteAllText(Path.Combine(folder, "accounts.csv"), "Account_LastName;Account_City\r\nMuster;Bern\r\n;Basel\r\nMeier;Chur\r\n");
			var config = new XElement("DataImport", new XElement("Import", new XAttribute("name", "Accounts"),
				new XElement("CreateUpdateOption", "CreateAlways"), new XElement("BatchSize", 10),
				new XElement("Reader", new XAttribute("name", "File"), new XAttribute("class", typeof(TextFileReader).AssemblyQualifiedName), new XElement("PathSelector", new XElement("Folder", folder), new XElement("IncludeFiles", "*.csv"))),
				new XElement("Conversion", new XAttribute("name", "CSV"), new XAttribute("class", typeof(CSVConversion).AssemblyQualifiedName)),
				new XElement("Gateway", new XAttribute("name", "Accounts"), new XAttribute("class", typeof(AccountsGateway).AssemblyQualifiedName))));
			// The job engine's entry of this run, running.
			LoggedInPortal.Known(JobStatus.GUID.Running, 94L);
			// The status query of job entry 94 returns the id mapped to the running status, so the
			// job sees itself as running.
			LoggedInPortal.Rows("FROM terpJobEngineEntries WHERE JobEngineEntry_ID", "JobEngineEntry_Status_Dimension_ID", 94L);
			var job = new DataImportJobCommand();
			job.Init(portal, 1, 1, "", false, "", new NameValueCollection { ["DataImportConfig"] = config.ToString() });
			var log = new Lines();
			// The level is set to All so that every message reaches the listener.
			Tracker.ts.Switch.Level = SourceLevels.All;
			Tracker.ts.Listeners.Add(log);
			try
			{
				job.Execute();
			}
			finally
			{
				// The listener is removed even when the job throws, so it does not stay on the
				// static trace source.
				Tracker.ts.Listeners.Remove(log);
			}

			// The job completes even though one row was refused.
			Assert.Equal(JobCommandBase.ResultCode.Completed, job.Status);
			Assert.Equal(2, LoggedInPortal.Statements.Count(s => s.StartsWith("SQL INSERT INTO terpAccounts ( Account_ID, Account_BOID, Account_LastName, Account_City )")));
			Assert.Contains(log.All, l => l.Contains("DataMissing: Account_LastName"));
		}
	}
}
