/*
 * Tests that the accounts gateway, under IgnoreExistingData, returns false and leaves the item
 * null for a row whose key matches an existing account, while it still runs a look-alike query and
 * logs another matching account as a potential duplicate. LoggedInPortal supplies canned result
 * rows for queries containing a given text and records the statements sent. A trace listener is
 * attached by reflection to capture the log. Probe reaches the protected row lookup, and Lines
 * keeps every trace message.
 */
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Reflection;
using System.Xml.Linq;
using Nortavex.Business.CRM.Accounts;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Xunit;

namespace Nortavex.Connectivity.DataImport.Business.Tests
{
	/// <summary>The accounts gateway's row handling behind a login: existing accounts and look-alikes.</summary>
	public class AccountsGatewayTests
	{
		/// <summary>
		/// Subclass only to call the protected GetBusinessItem; null goes to the base constructor's
		/// third argument.
		/// </summary>
		private sealed class Probe : AccountsGateway
		{
			public Probe(Portal p, DataImportConfig c, KeyFieldResolver r) : base(p, c, null, r) { }
			public bool Get(ref BusinessItem item, Hashtable row) => GetBusinessItem(ref item, row);
		}

		/// <summary>
		/// Keeps both Write and WriteLine output, so an assertion can search any fragment.
		/// </summary>
		private sealed class Lines : TraceListener
		{
			public readonly List<string> All = new List<string>();
			public override void Write(string message) => All.Add(message);
			public override void WriteLine(string message) => All.Add(message);
		}

		[Fact]
		public void An_existing_account_is_kept_and_look_alikes_are_logged_as_potential_duplicates()
		{
			var portal = LoggedInPortal.Begin("Account_Number");
			portal.Application.Interactive = false;
			ContainerFactory.RegisterInstance<IMatchFinder>(x => new MatchFinder(portal));
			// One existing account, with values given row by row over the four columns: ID 7,
			// object 1, GUID g7, number A-7, the same number as the imported row.
			LoggedInPortal.Rows("JOIN tbw2Items ON Item_ID = Account_ID", "Account_ID, Item_BOID, Item_Guid, Account_Number", 7L, 1L, "g7", "A-7");
			// Two match rows of four values each: (1, 1, 7, 1) is the account itself and (1, 1, 9,
			// 1) is account 9, which the log must name as a potential duplicate.
			LoggedInPortal.Rows("Account_Active=1", "LastNameMatch, PhoneMatch, Account_ID, Account_BOID", 1L, 1L, 7L, 1L, 1L, 1L, 9L, 1L);
			// The trace source is a private static field; its switch is set to All so no message
			// is filtered out before it reaches the listener.
			var source = (TraceSource)typeof(OblaTec.BW2Browser.Tools.Trace).GetField("m_TraceSource", BindingFlags.NonPublic | BindingFlags.Static).GetValue(null);
			var log = new Lines();
			source.Switch.Level = SourceLevels.All;
			source.Listeners.Add(log);

			var resolver = new KeyFieldTableResolver(portal, "Account_Number");
			resolver.Initialize("terpAccounts", "Account_ID");
			var config = new DataImportConfig(new XElement("Import", new XAttribute("name", "Accounts"), new XElement("CreateUpdateOption", "IgnoreExistingData"),
				new XElement("BatchSize", 1), new XElement("Gateway", new XAttribute("name", "Accounts"))));
			BusinessItem item = null;
			var row = new Hashtable { ["Account_Number"] = "A-7", ["Account_LastName"] = "Muster", ["Account_Street"] = "Kingsway 12", ["Account_PostalCode"] = "8000" };
			try
			{
				Assert.False(new Probe(portal, config, resolver).Get(ref item, row));
			}
			finally
			{
				// Removed in finally so the shared static trace source does not keep this listener
				// after the test.
				source.Listeners.Remove(log);
			}

			Assert.Null(item);
			// The look-alike query compares the street against the first five characters of stored
			// streets and the postal code exactly.
			Assert.Contains(LoggedInPortal.Statements, s => s.Contains("'Kingsway 12' LIKE LEFT(Account_Street, 5)") && s.Contains("Account_PostalCode='8000'"));
			Assert.Contains(log.All, l => l.Contains("potential duplicate for account ID 9"));
		}
	}
}
