/*
 * Tests that gateways built by DataImportBuilder check the CreateUpdateOption and BatchSize from
 * the Import config and throw ArgumentException on combinations they reject. It also checks that
 * personnel import fails without a password setting, and that a gateway entry from the dataImport
 * configuration section builds its class. Build<T> names the gateway after the type and passes the
 * assembly-qualified name as its class.
 */
using System;
using System.IO;
using System.Xml;
using System.Xml.Linq;
using Nortavex.Connectivity.DataImport.Configuration;
using Xunit;

namespace Nortavex.Connectivity.DataImport.Business.Tests
{
	/// <summary>The import options and batch sizes that gateways accept, built as the import job builds them.</summary>
	public class GatewayOptionTests
	{
		/// <summary>
		/// The batch size defaults to 20 unless a test asks for another.
		/// </summary>
		private static IGateway Build<T>(string option, int batchSize = 20)
		{
			var config = new DataImportConfig(new XElement("Import", new XAttribute("name", "Test"),
				new XElement("CreateUpdateOption", option), new XElement("BatchSize", batchSize),
				new XElement("Gateway", new XAttribute("name", typeof(T).Name), new XAttribute("class", typeof(T).AssemblyQualifiedName))));
			return new DataImportBuilder(null, config).BuildGateway();
		}

		[Fact]
		public void Warehouse_stock_account_identifiers_product_references_and_bills_of_materials_are_imported_only_as_new_items()
		{
			// Each of these gateways accepts CreateAlways and rejects IgnoreExistingData. The bill
			// of materials gateway is built with batch size 1 because it rejects the default of
			// 20.
			foreach (var build in new Func<string, IGateway>[] { o => Build<WarehouseItemsGateway>(o), o => Build<AccountsIdentifiersGateway>(o),
				o => Build<ProductReferencesGateway>(o), o => Build<BillOfMaterialsGateway>(o, 1) })
			{
				Assert.NotNull(build("CreateAlways"));
				Assert.Throws<ArgumentException>(() => build("IgnoreExistingData"));
			}
		}

		[Fact]
		public void Product_relations_and_bills_of_materials_are_imported_one_row_per_batch()
		{
			// Customer relations are accepted with batch size 1. Supplier relations with 20 throw,
			// and so do bills of materials with CreateAlways at batch size 20.
			Assert.NotNull(Build<CustomerRelationsGateway>("OverrideExistingData", 1));
			Assert.Throws<ArgumentException>(() => Build<SupplierRelationsGateway>("OverrideExistingData"));
			Assert.Throws<ArgumentException>(() => Build<BillOfMaterialsGateway>("CreateAlways"));
		}

		private sealed class Personnels : PersonnelsGateway
		{
			/// <summary>
			/// Null portal and collaborators. Run calls ImportItems on an empty document, and the
			/// config carries no password element.
			/// </summary>
			public Personnels(DataImportConfig c) : base(null, c, null, null) { }
			public void Run() => ImportItems(new XDocument());
		}

		[Fact]
		public void Personnel_is_not_imported_without_the_password_its_users_get()
		{
			var config = new DataImportConfig(new XElement("Import", new XAttribute("name", "Test"), new XElement("CreateUpdateOption", "CreateAlways"),
				new XElement("BatchSize", 1), new XElement("Gateway", new XAttribute("name", "Personnels"))));
			Assert.Throws<ArgumentException>(() => new Personnels(config).Run());
		}
	
		/// <summary>The dataImport section of the program's configuration file.</summary>
		private sealed class Section : DataImportSection
		{
			/// <summary>
			/// Reads the section from the given XML through DeserializeSection, as the
			/// configuration system would.
			/// </summary>
			public Section(string xml) => DeserializeSection(XmlReader.Create(new StringReader(xml)));
		}

		[Fact]
		public void Gateways_of_one_assembly_are_configured_by_name_and_built_from_their_class()
		{
			var assembly = typeof(WarehouseItemsGateway).Assembly.GetName().Name + ".dll";
			var section = new Section("<dataImport><gateways>" +
				$"<add name='Warehouse' assemblyFileName='{assembly}' typeName='{typeof(WarehouseItemsGateway).FullName}' />" +
				$"<add name='Identifiers' assemblyFileName='{assembly}' typeName='{typeof(AccountsIdentifiersGateway).FullName}' />" +
				"</gateways></dataImport>");

			var config = new DataImportConfig(new XElement("Import", new XAttribute("name", "Test"), new XElement("CreateUpdateOption", "CreateAlways"), new XElement("BatchSize", 1),
				new XElement("Gateway", new XAttribute("name", "Warehouse"), new XAttribute("class", section.Gateways["Warehouse"].ElementType))));

			Assert.IsType<WarehouseItemsGateway>(new DataImportBuilder(null, config).BuildGateway());
		}
	}
}
