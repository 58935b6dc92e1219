/*
 * Copies one source value, from a table row or from a business item, into one shop field as text,
 * with decimals and dates put into fixed formats. Subclasses such as ExportAsHtml reuse its names
 * and destination and supply their own formatting.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Tools;

    public class ExportProperty: PropertyMapping
    {
        public override IEnumerable<string> DestinationProperties
        {
            get { return new[] { ShopName }; }
        }

        public override void Execute(Table table, int index, IShopData data, ExecutionContext context)
        {
            var value = table.GetValue(index, PrimeName);
            SetValue(value, data);
        }

        public override void Execute(BusinessItem bi, IShopData data, ExecutionContext context)
        {
            object value = bi.Properties[PrimeName];
            SetValue(value, data);
        }

        protected void SetValue(object value, IShopData data)
        {
            // Null and the default DateTime both fall back to DefaultValue. Decimals use the
            // invariant culture, so 3.50m becomes "3.50". Dates become "yyyy-MM-dd HH:mm:ss", and
            // every other type uses ToString.
            if(value != null) {
                var valueType = value.GetType();
                if(valueType == typeof(decimal)) {
                    data[ShopName] = ((decimal)value).ToString(CultureInfo.InvariantCulture);
                }
                else if(valueType == typeof(DateTime)) {
                    if((DateTime)value != default(DateTime)) {
                        data[ShopName] = ((DateTime)value).ToString("yyyy-MM-dd HH:mm:ss");
                    }
                    else {
                        data[ShopName] = DefaultValue;
                    }
                }
                else {
                    data[ShopName] = value.ToString();
                }
            }
            else {
                data[ShopName] = DefaultValue;
            }
        }
    }
}
