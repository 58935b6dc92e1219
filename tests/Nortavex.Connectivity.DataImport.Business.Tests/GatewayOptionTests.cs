using System;
using System.Xml.Linq;
using Xunit;

namespace Nortavex.Connectivity.DataImport.Business.Tests
{
	/// <summary>The import options and batch sizes that gateways accept, built as the import job builds them.</summary>
	public class GatewayOptionTests
	{
		private static IGateway Build<T>(string option, int batchSize = 20)
		{
			var config = new DataImportConfig(new XElement("Import", new XAttribute("name", "Test"),
				new XElement("CreateUpdateOption", option), new XElement("BatchSize", batchSize),
				new XElement("Gateway", new XAttribute("name", typeof(T).Name), new XAttribute("class", typeof(T).AssemblyQualifiedName))));
			return new DataImportBuilder(null, config).BuildGateway();
		}

		[Fact]
		public void Warehouse_stock_and_account_identifiers_are_imported_only_as_new_items()
		{
			foreach (var build in new Func<string, IGateway>[] { o => Build<WarehouseItemsGateway>(o), o => Build<AccountsIdentifiersGateway>(o) })
			{
				Assert.NotNull(build("CreateAlways"));
				foreach (var option in new[] { "IgnoreExistingData", "OverrideExistingData", "OverrideOnlyExistingData" })
					Assert.Throws<ArgumentException>(() => build(option));
			}
		}

		[Fact]
		public void Product_relations_are_imported_one_row_per_batch()
		{
			Assert.NotNull(Build<CustomerRelationsGateway>("OverrideExistingData", 1));
			Assert.Throws<ArgumentException>(() => Build<SupplierRelationsGateway>("OverrideExistingData"));
		}
	}
}
