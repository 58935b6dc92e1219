/*
 * Exports a variant's stock quantity as a string, computed by the StockQuantityCalculator in the
 * execution context with a calculation type set per mapping. Rows with no variant, or whose
 * variant isn't warehouse managed, send "0" without asking the calculator.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Xml.Linq;
    using Nortavex.Connectivity.EShop.PhpepperShop.Settings;
    using Nortavex.Connectivity.EShop.PhpepperShop.StockQuantities;
    using OblaTec.BW2Browser.Tools;
    using Nortavex.Diagnostics.Extensions;
    public class ExportProductWarehouseStock: MappingItem
    {
        protected IExportConnectorSettings settings;
        private const string QuantityCalculationArgumentName = "quantityCalculation";
        private const string ShopNameArgumentName = "shopName";

        public string ShopName { get; private set; }
        /// <summary>
        /// Defaults to OpenEndForecasted when the quantityCalculation argument is absent, empty or
        /// unparsable.
        /// </summary>
        public StockQuantityCalculationType QuantityCalculation { get; private set; }

        public ExportProductWarehouseStock(IExportConnectorSettings settings)
        {
            this.settings = settings;
        }

        public override void Load(XElement element)
        {
            ShopName = LoadOutArgument(element, ShopNameArgumentName, true);
            QuantityCalculation = StockQuantityCalculationType.OpenEndForecasted;
            var value = LoadInArgument(element, QuantityCalculationArgumentName, false);
            if(!string.IsNullOrEmpty(value)) {
                StockQuantityCalculationType parsed;
                // Enum.TryParse is case-sensitive in this form and also accepts numeric strings.
                if(Enum.TryParse(value, out parsed)) {
                    QuantityCalculation = parsed;
                    // Returning on success skips the warning, so it is logged only for a value
                    // that fails to parse.
                    return;
                }
                ts.Warning1(string.Format("Value [{0}] of argument {1} cannot be parsed. Using default [{2}]", value, QuantityCalculationArgumentName, QuantityCalculation));
            }
        }

        public override IEnumerable<string> DestinationProperties
        {
            get { return new [] { ShopName }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            long productVariantId = Convert.ToInt64(table.GetValue(index, "ProductVariant_ID"));
            if(productVariantId == 0L) {
                data[ShopName] = "0";
                return;
            }
            bool managed = table.GetValueAsBoolean(index, "ProductVariant_WarehouseManaged");
            if(!managed) {
                data[ShopName] = "0";
                return;
            }
            // The calculator is found by type, so an instance of StockQuantityCalculator must be
            // stored in the context.
            var calculator = context.GetValue<StockQuantityCalculator>();
            var quantity = calculator.Calculate(productVariantId, QuantityCalculation);
            // The invariant culture keeps the output independent of the server's regional
            // settings.
            data[ShopName] = quantity.ToString(CultureInfo.InvariantCulture);
        }
    }
}
