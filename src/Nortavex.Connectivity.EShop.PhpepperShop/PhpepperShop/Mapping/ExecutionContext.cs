/*
 * Holds the objects that mapping items share during a run, such as calculators, resolvers and
 * lookup dictionaries, in one string-keyed dictionary. A caller stores each object under one of
 * the name constants with SetValue. Mapping items read it back either by name or, through
 * GetValue<T>(), by its type alone.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    using System.Collections.Generic;
    using System.Linq;
    using Nortavex.Connectivity.EShop.PhpepperShop.Documents;
    using Nortavex.Connectivity.EShop.PhpepperShop.StockQuantities;

    public class ExecutionContext
    {
        public const string Identifiers = "identifiers";
        public const string Products = "products";
        public const string ProductIdenifiers = "productidentifiers";
        public const string ProductImages = "productimages";
        public const string ProductDocumentation = "productdocumentation";
        public const string AccountResolver = "accountresolver";
        public const string SalesDocumentResolver = "salesdocumentresolver";
        public const string PriceCalculator = "pricecalculator";
        public const string StockQuantityCalculator = "stockquantitycalculator";
        public const string Discounts = "discounts";
        public const string ProductOptions = "productreferences";
        public const string DebtorPrices = "debtorprices";
        
        private Dictionary<string, object> m_Values;

        public ExecutionContext()
        {
            m_Values = new Dictionary<string, object>();
        }

        public void SetValue(string name, object value)
        {
            // Dictionary.Add throws if the name is already present, so replacing a value needs
            // RemoveValue first.
            m_Values.Add(name, value);
        }

        public void RemoveValue(string name)
        {
            m_Values.Remove(name);
        }

        public object GetValue(string name)
        {
            if(m_Values.ContainsKey(name)) {
                return m_Values[name];
            }
            return null;
        }

        public T GetValue<T>(string name)
        {
            // An unknown name yields null, which casts to null for a reference-type T but throws
            // for a value-type T.
            return (T)GetValue(name);
        }

        public T GetValue<T>()
        {
            // Takes the first entry whose value is a T, and with several such entries the choice
            // follows the dictionary's enumeration order. With no match the default pair's null
            // Value is cast, which gives null for reference types.
            return (T)m_Values.Where(x => x.Value is T).FirstOrDefault().Value;
        }
    }
}
