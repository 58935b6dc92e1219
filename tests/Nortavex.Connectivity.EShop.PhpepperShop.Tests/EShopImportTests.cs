/*
 * Tests the shop connector's import of orders and customers against an in-memory shop and a portal
 * whose database answers come from LoggedInPortal. The Shop fake keeps the exchange folder as a
 * dictionary of paths to bytes, and each command request writes the answer file that the import
 * then downloads and deletes. Import subclasses EShopImport, sets its settings and mappings
 * directly, and replaces the sales document write and check with recorders. Tests built on Import
 * call Begin first to reset the scripted rows and recorded statements. The later tests call Start
 * and Connector instead, so the real Initialize reads connector 3 from scripted rows and reaches
 * the shop through ShopClient, which is registered in the container.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security;
using System.Text;
using System.Xml.Linq;
using Nortavex.Business;
using Nortavex.Business.CRM.Accounts;
using Nortavex.Connectivity.EShop.PhpepperShop.Connection;
using Nortavex.Connectivity.EShop.PhpepperShop.Mapping;
using Nortavex.Connectivity.EShop.PhpepperShop.Settings;
using Nortavex.ObjectModel;
using OblaTec.BusinessSuite;
using OblaTec.BW2Global;
using Xunit;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Tests
{
	/// <summary>
	/// Importing the shop's orders as sales documents and its customers as accounts, on a portal set up as a
	/// login leaves it. Writing a document through the portal's business objects needs the portal's
	/// configured objects, which the test portal lacks, so that step reports to the test.
	/// </summary>
	public class EShopImportTests
	{
		/// <summary>
		/// Order template: {0} is the order id, {1} the invoice total and {2} the currency rounding
		/// factor. Every order is for customer K7 and has an empty item list.
		/// </summary>
		private const string Order =
			"<BESTELLUNG><BESTELLUNGS_ID>{0}</BESTELLUNGS_ID><KUNDE><KUNDEN_NR>K7</KUNDEN_NR></KUNDE>" +
			"<RECHNUNGSBETRAG>{1}</RECHNUNGSBETRAG><WAEHRUNG_RUNDUNGSFAKTOR>{2}</WAEHRUNG_RUNDUNGSFAKTOR><ARTIKELLISTE/></BESTELLUNG>";

		/// <summary>The shop: files in its exchange folder; a data request writes the answer file.</summary>
		internal sealed class Shop : IShopFileClient, IShopCommandClient
		{
			/// <summary>
			/// The exchange folder by path. Uploaded keeps every file sent, even after the import
			/// deletes it from Files.
			/// </summary>
			public readonly Dictionary<string, byte[]> Files = new Dictionary<string, byte[]>();
			public readonly Dictionary<string, byte[]> Uploaded = new Dictionary<string, byte[]>();
			/// <summary>
			/// Command URLs in the order the import sent them, so tests can assert the exact
			/// sequence.
			/// </summary>
			public readonly List<string> Requests = new List<string>();
			/// <summary>
			/// The answer contents a get request writes. A test must set these before the import
			/// runs, because ExecuteShopCommand reads them only when the request arrives.
			/// </summary>
			public string OrdersFile;
			public string CustomersFile;

			public void Connect(string url, string user, SecureString securePassword) { }
			/// <summary>
			/// The chained assignment stores the same array in both dictionaries.
			/// </summary>
			public void UploadFile(string path, byte[] data) => Files[path] = Uploaded[path] = data;
			public bool CheckFileExists(string path) => Files.ContainsKey(path);
			/// <summary>
			/// A path missing from Files makes the dictionary indexer throw, so the import must
			/// request or check a file before downloading it.
			/// </summary>
			public void DownloadFile(string path, Stream stream) => stream.Write(Files[path], 0, Files[path].Length);
			public void DeleteFile(string path) => Files.Remove(path);
			/// <summary>
			/// Listing is not supported, so any test that reaches it fails.
			/// </summary>
			public IEnumerable<FtpDirectoryItem> ListDirectory(string path) => throw new NotSupportedException();
			public void Dispose() { }

			/// <summary>
			/// The answer file is named after the command. For "...?do=set_kunden&amp;",
			/// Split('=')[1] gives "set_kunden&amp;" and TrimEnd gives "set_kunden", so an empty
			/// set_kunden_ok.csv appears in the folder.
			/// </summary>
			public void ExecuteShopCommand(string url)
			{
				Requests.Add(url);
				// The orders answer is written at request time from OrdersFile. If OrdersFile is
				// null, Encoding.GetBytes throws.
				if (url.Contains("do=get_bestellungen"))
					Files["shop/Admin/caller/cli_datenaustausch/get_bestellungen_out.xml"] = Encoding.UTF8.GetBytes(OrdersFile);
				if (url.Contains("do=get_kunden"))
					Files["shop/Admin/caller/cli_datenaustausch/get_kunden_out.csv"] = Encoding.UTF8.GetBytes(CustomersFile);
				// A data file sent (set_...) is taken in: the shop answers with its file of the rows done.
				if (url.Contains("do=set_"))
					Files["shop/Admin/caller/cli_datenaustausch/" + url.Split('=')[1].TrimEnd('&') + "_ok.csv"] = new byte[0];
			}
		}

		/// <summary>
		/// CHF with id 1 is the only currency and also the base currency. There are no company
		/// currencies and no exchange rates.
		/// </summary>
		private sealed class Currencies : ICurrencyLoader
		{
			public IEnumerable<Currency> LoadCurrencies() => new[] { new Currency(1, "CHF", 1, 2, 0.01m, 0.05m, 0.01m, 0.01m) };
			public long GetBaseCurrencyId() => 1;
			public IDictionary<long, long> LoadCompanyCurrencies() => new Dictionary<long, long>();
			public ExchangeRate LoadRate(long currencyId, long companyId, DateTime date) => default(ExchangeRate);
			public IEnumerable<ExchangeRate> LoadRates(long currencyId, long companyId, DateTime from, DateTime to) => new ExchangeRate[0];
			public event EventHandler<ExchangeRateModifiedEventArgs> ExchangeRateModified { add { } remove { } }
		}

		/// <summary>
		/// Counts account lookups and answers each one with the single match 90. Contact lookups
		/// return null.
		/// </summary>
		private sealed class Matches : IMatchFinder
		{
			public int Asked;
			public IEnumerable<ItemUniqueId> FindAccountMatch(VerificationAccountModel model)
			{
				Asked++;
				return new[] { new ItemUniqueId(90, 7, "existing") };
			}
			public IEnumerable<ItemUniqueId> FindContactMatch(VerificationContactModel model) => null;
		}

		/// <summary>The import of connector 3, configured as EShopBase.Initialize leaves it.</summary>
		private class Import : EShopImport
		{
			/// <summary>
			/// Records each write as "order id/customer number" and each check as "checked id", in
			/// the order they are called.
			/// </summary>
			public readonly List<string> Written = new List<string>();
			public readonly Shop Shop = new Shop();
			/// <summary>
			/// When this is set, CreateSalesDocument throws it instead of writing.
			/// </summary>
			public Exception WriteError;

			public Import(CheckDuplicateAccountsMode mode = CheckDuplicateAccountsMode.Always) : base(3)
			{
				// Replaces the container's currency calculator, so currency lookups during the
				// import see only CHF.
				ContainerFactory.RegisterInstance<ICurrencyCalculator>(c => CurrencyCalculator.CreateTestInstance(new Currencies()));
				// Settings has no public setter, so it is set through reflection on EShopBase.
				// SalesDocumentBoid 21 matches the sales document business object of connector 3's
				// row in Connector.
				typeof(EShopBase).GetProperty("Settings", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
					.SetValue(this, new ConnectorSettings { SalesDocumentBoid = 21, CheckDuplicateAccounts = mode });
				// The repository is built from Settings, so this must come after the settings are
				// assigned.
				m_MappingRepository = new MappingRepository(Settings);
				// Each Key mapping links a shop field to its key column. SalesDocumentItem has no
				// conversions because the orders carry empty item lists.
				m_MappingRepository.Parse(
					"<Connector><Mappings>" +
					Key("IndividualAccount", "KUNDEN_NR", "Account_ShopKey") + Key("Contact", "KUNDEN_NR", "AccountContact_ShopKey") +
					Key("SalesDocument", "BESTELLUNGS_ID", "SalesDocument_ShopKey") + "<Mapping name='SalesDocumentItem'/>" +
					"</Mappings></Connector>", false);
				// The same Shop serves as both the file client and the command client, so a
				// command's answer file can be downloaded at once.
				m_Connector = new EShopConnectorHelper(Shop, Shop);
			}

			/// <summary>
			/// Key("Contact", "KUNDEN_NR", "AccountContact_ShopKey") yields a Contact mapping with
			/// a Key conversion from the shop field KUNDEN_NR to AccountContact_ShopKey.
			/// </summary>
			private static string Key(string mapping, string shopKey, string primeKey) =>
				$"<Mapping name='{mapping}'><Conversion name='Key'><InArgument name='shopKey'>{shopKey}</InArgument>" +
				$"<OutArgument name='primeKey'>{primeKey}</OutArgument></Conversion></Mapping>";

			/// <summary>
			/// Returns 60 plus the number of entries in Written, so the first write returns 61.
			/// That is why the first test expects "checked 61".
			/// </summary>
			protected override long CreateSalesDocument(XElement orderElement, IShopData orderData, Mapping.ExecutionContext context)
			{
				if (WriteError != null)
					throw WriteError;
				Written.Add(orderData["BESTELLUNGS_ID"] + "/" + orderData["KUNDEN_NR"]);
				return 60 + Written.Count;
			}

			protected override void ValidateSalesDocument(long salesDocumentId, XElement orderElement)
			{
				Written.Add("checked " + salesDocumentId);
			}

			/// <summary>
			/// Imports one order with total 12.50 and rounding 0.05, and returns the result as
			/// text, for example "Skipped".
			/// </summary>
			public string ImportOrder(string id) => ImportSalesDocument(XElement.Parse(string.Format(Order, id, "12.50", "0.05"))).ToString();

			/// <summary>
			/// Calls the base check directly, bypassing the recording override, for document 61 and
			/// an order with the given total and rounding.
			/// </summary>
			public void Validate(string total, string rounding) => base.ValidateSalesDocument(61, XElement.Parse(string.Format(Order, "1", total, rounding)));

			/// <summary>
			/// Passes this import's own Matches, so Asked counts how often duplicates were looked
			/// for.
			/// </summary>
			public ItemUniqueId CheckDuplicates(OblaTec.BW2Browser.BusinessObjects.BusinessItem account) => CheckDuplicatedCustomers(account, Matches);

			public readonly Matches Matches = new Matches();
		}

		/// <summary>
		/// Clears earlier answers and statements, then registers the three shop key columns that
		/// the mappings name.
		/// </summary>
		private static void Begin()
		{
			LoggedInPortal.Begin("terpAccounts.Account_ShopKey", "terpAccountsContacts.AccountContact_ShopKey", "terpSalesDocuments2.SalesDocument_ShopKey");
			// The connector's open exchange record for orders, with no data yet.
			LoggedInPortal.Rows("FROM terpShopDataExchange", "ShopDataExchange_ID, ShopDataExchange_State, ShopDataExchange_EShopConnector_ID, ShopDataExchange_ObjectType, ShopDataExchange_Data, " +
				"ShopDataExchange_DataExchangeDate, ShopDataExchange_OriginalDataDate", 7L, 0L, 3L, 1L, new byte[0], DateTime.Today, DateTime.Today);
			// The languages' business object, whose cached items give a message's language.
			LoggedInPortal.Known("0c4ab787-2c1e-4a17-a708-9af64a2cb712", 8);
			// The document statuses as the portal knows them (the resolver ignores deleted documents).
			var id = 9L;
			// Gives each public static field of DocumentEditStatus.GUID its own id, counting up
			// from 9.
			foreach (var status in typeof(OblaTec.BusinessSuite.SalesPurchaseBase.DocumentEditStatus.GUID).GetFields())
				LoggedInPortal.Known((string)status.GetValue(null), id++);
		}

		/// <summary>
		/// Order 100's key resolves to existing document 55, so only order 101 is written. The
		/// import counts 2 orders with 1 skipped.
		/// </summary>
		[Fact]
		public void Orders_fetched_from_the_shop_become_sales_documents_unless_their_key_is_known()
		{
			Begin();
			// Order 100 was imported before.
			LoggedInPortal.Rows("SalesDocument_ShopKey = 'PepperEShop_100'", "SalesDocument_ID, SalesDocument_Edit_Status_Dimension_ID", 55L, 1L);
			var import = new Import();
			import.Shop.OrdersFile = "<SHOP><BESTELLUNGEN>" + string.Format(Order, 100, "1", "0.05") + string.Format(Order, 101, "1", "0.05") + "</BESTELLUNGEN></SHOP>";
			CompletedEventArgs completed = null;
			import.OnCompleted += (s, e) => completed = e;

			import.ImportOrders();

			// Only the get request is sent; no set_ request follows the import.
			Assert.Equal(new[] { "shop/Admin/caller/caller_aufruf.php?do=get_bestellungen&" }, import.Shop.Requests.ToArray());
			// The new order is written with the customer number copied in, then checked under its new id.
			Assert.Equal(new[] { "101/K7", "checked 61" }, import.Written.ToArray());
			Assert.Equal((2, 1), (completed.TotalCount, completed.SkippedCount));
			// The answer file is taken off the shop once it is kept in the exchange record.
			Assert.Empty(import.Shop.Files);
			Assert.Contains(LoggedInPortal.Statements, s => s.StartsWith("SQL UPDATE terpShopDataExchange SET ShopDataExchange_Data"));
		}

		/// <summary>
		/// Without a handler the writer's exception escapes unchanged. With a handler that sets
		/// Skip, the order is reported as skipped instead.
		/// </summary>
		[Fact]
		public void A_failing_order_is_skipped_only_when_the_error_handler_says_so()
		{
			Begin();
			var import = new Import();
			// The message holds a [{Product}] placeholder, which is filled from
			// LocalizableMessage. The handler sees "No price for [A1]".
			var error = new LocalizableException(null, "No price for [{Product}]");
			error.LocalizableMessage.SetString("Product", "A1");
			import.WriteError = error;

			Assert.Same(error, Assert.Throws<LocalizableException>(() => import.ImportOrder("101")));

			IEShopImport.OrderErrorEventArgs seen = null;
			import.OnOrderError += (s, e) => { seen = e; e.Skip = true; };
			Assert.Equal("Skipped", import.ImportOrder("101"));
			// The event's key carries the PepperEShop_ prefix in front of the order id.
			Assert.Equal(("PepperEShop_101", "No price for [A1]"), (seen.Key, seen.Message));
		}

		/// <summary>
		/// A total that is not a number ("12.5O" ends in the letter O) fails to convert. A rounding
		/// factor of 0.01 differs from the 0.0500 the check expects.
		/// </summary>
		[Fact]
		public void The_shop_total_is_checked_only_with_the_currency_rounding_of_the_connector()
		{
			Begin();
			var import = new Import();
			Assert.Contains("Cannot convert [12.5O] to decimal for [RECHNUNGSBETRAG]", Assert.Throws<ArgumentException>(() => import.Validate("12.5O", "0.05")).Message);
			Assert.Contains("Expected: 0.0500, actual 0.0100", Assert.Throws<ArgumentException>(() => import.Validate("12.50", "0.01")).Message);
		}

		/// <summary>
		/// Name/value pairs for OpenedItem, each stored as a string property.
		/// </summary>
		private static readonly object[] Address =
		{
			"Account_LastName", "Meier", "Account_AddressLine1", "", "Account_PostalCode", "3000", "Account_Street", "Gasse",
			"Account_HouseNumber", "1", "Account_City", "Bern", "Account_Phone1", ""
		};

		/// <summary>
		/// Off never asks and keeps the new item's id 0. OnlyNew keeps the existing item 40 without
		/// asking, but asks for the new one, and the handler picks match 90. Always asks even for
		/// item 40, and the cancelling handler keeps 40.
		/// </summary>
		[Fact]
		public void Duplicate_accounts_are_looked_for_as_the_connector_setting_says()
		{
			Begin();
			OblaTec.BW2Browser.Application.CurrentInstance.Interactive = true;
			var existing = LoggedInPortal.OpenedItem(7, 40, Address);
			var created = LoggedInPortal.OpenedItem(7, 0, Address);

			var off = new Import(CheckDuplicateAccountsMode.Off);
			off.OnDuplicatedAccount += (s, e) => e.SelectedId = e.ExistingIds.First();
			Assert.Equal(0L, off.CheckDuplicates(created).Id);

			var onlyNew = new Import(CheckDuplicateAccountsMode.OnlyNew);
			onlyNew.OnDuplicatedAccount += (s, e) => e.SelectedId = e.ExistingIds.First();
			Assert.Equal(40L, onlyNew.CheckDuplicates(existing).Id);
			Assert.Equal(90L, onlyNew.CheckDuplicates(created).Id);

			var always = new Import();
			always.OnDuplicatedAccount += (s, e) => e.Cancel = true;
			// The user keeps the imported account.
			Assert.Equal(40L, always.CheckDuplicates(existing).Id);
			// The lookup counts confirm the rule: only OnlyNew for a new item, and Always, query
			// the match finder.
			Assert.Equal((0, 1, 1), (off.Matches.Asked, onlyNew.Matches.Asked, always.Matches.Asked));
		}

		/// <summary>The shop of the connector, as a registered custom client of the shop's files and commands.</summary>
		internal sealed class ShopClient : ICustomShopFileClient, ICustomShopCommandClient
		{
			/// <summary>
			/// The container creates a new ShopClient on each resolution, but every instance
			/// forwards to this one static Shop. A test's CustomersFile therefore reaches whichever
			/// client the import builds, and the Shop's state carries over between tests.
			/// </summary>
			public static readonly Shop Shop = new Shop();
			public void Connect(string url, string user, SecureString securePassword) => Shop.Connect(url, user, securePassword);
			public void UploadFile(string path, byte[] data) => Shop.UploadFile(path, data);
			public bool CheckFileExists(string path) => Shop.CheckFileExists(path);
			public void DownloadFile(string path, Stream stream) => Shop.DownloadFile(path, stream);
			public void DeleteFile(string path) => Shop.DeleteFile(path);
			public IEnumerable<FtpDirectoryItem> ListDirectory(string path) => Shop.ListDirectory(path);
			public void ExecuteShopCommand(string url) => Shop.ExecuteShopCommand(url);
			public void Dispose() { }
		}

		/// <summary>
		/// The client started behind the login with the 031 part: the accounts and the connector users as the portal defines them,
		/// CHF as the base currency, the shop as the registered client of its files and commands, the connector's two users.
		/// </summary>
		internal static OblaTec.BW2Browser.Portal Start()
		{
			var accountFields = new[] { "Account_ID", "Account_BOID", "Account_LastName", "Account_InterfaceKey1", "Account_IsIndividualAccount", "Account_FirstName",
				"Account_Street", "Account_HouseNumber", "Account_AddressLine1", "Account_PostalCode", "Account_City", "Account_Phone1", "Account_Email1" };
			var userFields = new[] { "ExternalConnectorUser_ID", "ExternalConnectorUser_BOID", "ExternalConnectorUser_Username", "ExternalConnectorUser_CustomBit01",
				"ExternalConnectorUser_PasswordEncrypted", "ExternalConnectorUser_PasswordSalt" };
			var portal = ClientStart.Run(new[] { "tbw2Items.Item_ID", "tbw2Items.Item_BOID", "tbw2Items.Item_Guid", "terpAccountsContacts.AccountContact_InterfaceKey1",
				"terpSalesDocuments.SalesDocument_InterfaceKey1", "terpExternalConnectors.ExternalConnector_ID", "terpExternalConnectors.ExternalConnector_BOID",
				"terpExternalConnectors.ExternalConnector_ConfigXML" }.Concat(accountFields.Select(f => "terpAccounts." + f)).Concat(userFields.Select(f => "terpExternalConnectorsUsers." + f)).ToArray(),
				LicenseState.Unknown, typeof(OblaTec.BW2Browser.BusinessObjects.BusinessItem), typeof(Nortavex.BW2Client.Extensions.Services.BusinessItemTextService),
				typeof(CurrencyCalculator), typeof(OblaTec.BusinessSuite.Accounts.Account), typeof(MatchFinder), typeof(EShopImport));
			// Column types follow the name: Account_ID becomes bigint, Account_BOID int,
			// Account_IsIndividualAccount bit, and the rest nvarchar.
			ClientStart.BusinessObject(91L, Constants.Accounts.Objects.Account.Guid, "", "terpAccounts",
				accountFields.Select(f => (f, f.EndsWith("_ID") ? "bigint" : f.EndsWith("BOID") ? "int" : f.StartsWith("Account_Is") ? "bit" : "nvarchar", false)).ToArray());
			// Here the CustomBit column becomes bit and PasswordSalt becomes int.
			ClientStart.BusinessObject(97L, "5b0c39a3-6d3e-4b8e-9d43-0e3b5a1c0310", typeof(BusinessSuiteBase).FullName, "terpExternalConnectorsUsers",
				userFields.Select(f => (f, f.EndsWith("_ID") ? "bigint" : f.EndsWith("BOID") ? "int" : f.Contains("Bit") ? "bit" : f.EndsWith("Salt") ? "int" : "nvarchar", false)).ToArray());
			// The portal's currencies: CHF, the base currency.
			ContainerFactory.RegisterInstance<ICurrencyCalculator>(c => CurrencyCalculator.CreateTestInstance(new Currencies()));
			ContainerFactory.RegisterInstance<ICustomShopFileClient>(c => new ShopClient());
			ContainerFactory.RegisterInstance<ICustomShopCommandClient>(c => new ShopClient());
			// Two active connector users, 41 and 42, both of business object 97.
			LoggedInPortal.Rows("WHERE ExternalConnectorUser_Active = 1", "ExternalConnectorUser_ID, ExternalConnectorUser_BOID", 41L, 97L, 42L, 97L);
			// User 41 (ftpuser) has CustomBit01 set and user 42 (shopuser) does not. Both have an
			// empty password and salt 0.
			foreach (var (id, ftp, name) in new[] { (41L, true, "ftpuser"), (42L, false, "shopuser") })
			{
				LoggedInPortal.Rows("FROM tbw2Items WHERE Item_ID = " + id, "Item_ID, Item_BOID, Item_Guid", id, 97L, Guid.NewGuid().ToString());
				LoggedInPortal.Rows("WHERE ExternalConnectorUser_ID = " + id, string.Join(", ", userFields), id, 97L, name, ftp, "", 0L);
			}
			return portal;
		}

		/// <summary>Connector 3 of shop 5, active, below the product category root 69, with its own mapping XML.</summary>
		internal static void Connector(string configXml)
		{
			// Connector 3 belongs to shop 5 and has sales document business object 21 and product
			// category dimension 69. Its configuration XML is passed in by the test.
			LoggedInPortal.Rows("SELECT EShopConnector_ID FROM terpExternalConnectors", "EShopConnector_ID", 3L);
			LoggedInPortal.Rows("SELECT * FROM terpExternalConnectors", "ExternalConnector_ID, EShopConnector_Shop_ID, ExternalConnector_URL01, ExternalConnector_URL02, Shop_Company_ID, " +
				"Shop_CompanySite_ID, Shop_SalesDocument_BusinessObject_ID, Shop_ShippingCosts_Product_ID, Shop_MinOrderSurcharges_Product_ID, Shop_CollectOnDeliveryFee_Product_ID, " +
				"EShopConnector_ProductCategory_Identifier_Dimension_ID, ExternalConnector_ParamsXML, ExternalConnector_ConfigXML",
				3L, 5L, "127.0.0.1", "http://127.0.0.1/shop/", 1L, 0L, 21L, 0L, 0L, 0L, 69L, "", configXml);
		}

		/// <summary>
		/// An empty Mappings element leaves the default mappings in force. The exchange record here
		/// has object type 0, while Begin uses 1.
		/// </summary>
		[Fact]
		public void A_connector_initializes_with_the_default_mappings_and_imports_a_customer()
		{
			Start();
			Connector("<Connector><Mappings/></Connector>");
			LoggedInPortal.Rows("FROM terpShopDataExchange", "ShopDataExchange_ID, ShopDataExchange_State, ShopDataExchange_EShopConnector_ID, ShopDataExchange_ObjectType, ShopDataExchange_Data, " +
				"ShopDataExchange_DataExchangeDate, ShopDataExchange_OriginalDataDate", 7L, 0L, 3L, 0L, new byte[0], DateTime.Today, DateTime.Today);
			// A semicolon-separated file with a header line and one customer, number 17.
			ShopClient.Shop.CustomersFile = "Kunden_Nr;Firma;Nachname;Vorname;Strasse;PLZ;Ort;Telefon;E-Mail\n17;;Meier;Anna;Gasse 1;3000;Bern;031 123;anna@example.org\n";

			// The import is resolved from the container, so Initialize reads connector 3 from the
			// scripted rows.
			var import = ContainerFactory.GetItem<IEShopImport>();
			import.Initialize();
			import.ImportCustomers();

			// The default mapping's fields of the customer, the shop key with its prefix.
			Assert.Contains(LoggedInPortal.Statements, s => s.StartsWith("SQL INSERT INTO terpAccounts ( Account_ID, Account_BOID, Account_LastName, Account_InterfaceKey1,") &&
				s.EndsWith("@1='Meier' @2='PepperEShop_17' @3='Anna' @4='Gasse 1' @5='3000' @6='Bern' @7='031 123' @8='anna@example.org'"));
		}

		/// <summary>
		/// The new connector's saved configuration is fed back as connector 3's configuration. The
		/// query on ExternalConnector_ID = 3 shows that the import then loaded it.
		/// </summary>
		[Fact]
		public void A_new_connector_created_through_the_portal_loads_with_the_configuration_it_was_created_with()
		{
			var portal = Start();
			// The connectors' business object, whose items are of the 031 connector class.
			ClientStart.BusinessObject(30L, "a73a2d87-61ff-4886-a785-3a0fbb248ebd", "Nortavex.Connectivity.EShop.PhpepperShop.EShopConnector", "terpExternalConnectors",
				("ExternalConnector_ID", "bigint", false), ("ExternalConnector_BOID", "int", false), ("ExternalConnector_ConfigXML", "nvarchar", false));

			var created = portal.CreateItem("a73a2d87-61ff-4886-a785-3a0fbb248ebd");
			// The connector as saved with its configuration, loaded by the import over the default mappings.
			Connector((string)created.Properties["ExternalConnector_ConfigXML"].Value);
			ContainerFactory.GetItem<IEShopImport>().Initialize();

			Assert.Equal("Nortavex.Connectivity.EShop.PhpepperShop.EShopConnector", created.GetType().FullName);
			Assert.Contains(LoggedInPortal.Statements, s => s.Contains("AND ExternalConnector_ID = 3"));
		}

		/// <summary>
		/// An empty import registered as the custom import, to see which one the container serves.
		/// </summary>
		private sealed class CustomImport : EShopsImport, ICustomEShopImport
		{
		}

		/// <summary>
		/// After Init, the container serves EShopsImport, found by querying active connectors of
		/// business object 30.
		/// </summary>
		[Fact]
		public void Startup_serves_the_shops_import_unless_a_custom_import_is_registered()
		{
			Begin();
			// The connectors' business object; no connector is active.
			LoggedInPortal.Known("a73a2d87-61ff-4886-a785-3a0fbb248ebd", 30);
			new Startup().Init();
			Assert.IsType<EShopsImport>(ContainerFactory.GetItem<IEShopImport>());
			Assert.Contains(LoggedInPortal.Statements, s => s.Contains("WHERE ExternalConnector_Active = 1 AND ExternalConnector_BOID = 30"));

			// Registering the custom import after Init still changes what GetItem returns, so the
			// choice is made when the import is resolved.
			ContainerFactory.Register<CustomImport, ICustomEShopImport>();
			Assert.IsType<CustomImport>(ContainerFactory.GetItem<IEShopImport>());
		}
	}
}
