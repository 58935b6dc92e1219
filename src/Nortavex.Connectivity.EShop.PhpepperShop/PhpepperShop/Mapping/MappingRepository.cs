/*
 * Loads XML mapping configuration into named Mapping objects and hands them out by name.
 * LoadDefaultMappings parses the embedded default files without merging, and later calls to Parse
 * with merge set to true overlay items on mappings that already exist. For each Mapping element,
 * ParseMapping picks the import or export direction from the mapping name. ParseMappingItems walks
 * the child elements, expands Include references recursively, and asks ParseMappingItem to create
 * and Load the right item type. Custom conversion types are created by reflection and receive the
 * connector settings when they have a suitable constructor.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;

using Nortavex.Utils;
using Nortavex.Connectivity.EShop.PhpepperShop.Settings;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    public class MappingRepository
    {
        /// <summary>
        /// Decides whether Property, Constant and Remove elements become import or export items.
        /// </summary>
        public enum Direction
        {
            Import,
            Export
        }

        protected static TraceSource ts = new TraceSource("Connectivity.EShop");

        /// <summary>
        /// Keyed by the mapping's name attribute with the default case-sensitive comparer.
        /// </summary>
        private Dictionary<string, Mapping> m_Mappings;
        /// <summary>
        /// Passed to every item type whose constructor takes settings, both built-in and custom.
        /// </summary>
        private ConnectorSettings settings;

        /// <summary>
        /// Manifest resource names of the embedded defaults. They are parsed in this order, and no
        /// two of them may define the same mapping name.
        /// </summary>
        private readonly string[] DefaultMappingFiles = new string[]
        {
            "Nortavex.Connectivity.EShop.PhpepperShop.Mapping.Xml.CategoryMapping.xml",
            "Nortavex.Connectivity.EShop.PhpepperShop.Mapping.Xml.DiscountMapping.xml",
            "Nortavex.Connectivity.EShop.PhpepperShop.Mapping.Xml.DebtorPriceMapping.xml",
            "Nortavex.Connectivity.EShop.PhpepperShop.Mapping.Xml.SalesDocumentMapping.xml",
            "Nortavex.Connectivity.EShop.PhpepperShop.Mapping.Xml.ProductMapping.xml",
            "Nortavex.Connectivity.EShop.PhpepperShop.Mapping.Xml.ProductOption.xml",
            "Nortavex.Connectivity.EShop.PhpepperShop.Mapping.Xml.AccountMapping.xml",
        };

        public MappingRepository(ConnectorSettings settings)
        {
            m_Mappings = new Dictionary<string, Mapping>();
            this.settings = settings;
        }

        /// <summary>
        /// Intended for an empty repository: each file is parsed with merge off, so a second call
        /// fails on the first name that is already present.
        /// </summary>
        public void LoadDefaultMappings()
        {
            Assembly assembly = Assembly.GetExecutingAssembly();

            foreach (var fileName in DefaultMappingFiles)
            {
                // GetManifestResourceStream returns null for an unknown resource name, and the
                // StreamReader constructor then throws.
                using (StreamReader reader = new StreamReader(assembly.GetManifestResourceStream(fileName)))
                {
                    string fileContents = reader.ReadToEnd();
                    Parse(fileContents, false);
                }
            }
        }

        public void Parse(string text, bool merge)
        {
            var document = XDocument.Parse(text);

            // The file must have a root element with a Mappings child; the root's own name is not
            // checked.
            if (document.Root == null || document.Root.Element("Mappings") == null)
            {
                throw new ArgumentException("Mapping configuration file has no [Mappings] element");
            }

            // Mappings are added one at a time, so when a later Mapping element fails, the earlier
            // ones from the same text stay in the repository.
            foreach (var mappingElement in document.Root.Element("Mappings").Elements("Mapping"))
            {
                Mapping mapping = ParseMapping(mappingElement);

                // Without merge, every name must be new. With merge, every name must already
                // exist, so an override file cannot introduce a new mapping.
                if (m_Mappings.ContainsKey(mapping.Name))
                {
                    if (merge)
                    {
                        m_Mappings[mapping.Name].Merge(mapping);
                    }
                    else
                    {
                        throw new InvalidOperationException(string.Format("There is already mapping {0} in the repository", mapping.Name));
                    }
                }
                else
                {
                    if (merge)
                    {
                        throw new InvalidOperationException(string.Format("There is no mapping {0} in the repository", mapping.Name));
                    }

                    m_Mappings.Add(mapping.Name, mapping);
                }
            }
        }

        /// <summary>
        /// Parse mapping configuration element and creates a new Mapping instance
        /// The parsing is quite straightforward
        /// </summary>
        /// <param name="mappingElement">Mapping configuration element</param>
        /// <returns>A new Mapping instance</returns>
        protected Mapping ParseMapping(XElement mappingElement)
        {
            string mappingName = null;

            if (mappingElement.Attribute("name") != null)
            {
                mappingName = mappingElement.Attribute("name").Value;
            }

            if (string.IsNullOrEmpty(mappingName))
            {
                throw new ArgumentException("Mapping configuration element should have a name");
            }

            // Only these five names, compared case-sensitively, are exports. Every other name,
            // such as SalesDocument or Contact, is treated as an import.
            Direction direction = Direction.Import;

            if (mappingName == "Category" || mappingName == "Discount" || mappingName == "DebtorPrice" || mappingName == "Product" || mappingName == "ProductOption")
            {
                direction = Direction.Export;
            }

            List<MappingItem> items = ParseMappingItems(mappingElement, direction);

            // The Mapping constructor rejects the list if two items share destination properties,
            // including items brought in through Include.
            return new Mapping(mappingName, items);
        }

        /// <summary>
        /// Given the Mapping configuration element, this method parses and returns all the mapping items
        /// As the method is called recursively (multiple level includes are possible, without any level 
        /// restriction), include configurations are also resolved.
        /// </summary>
        /// <param name="mappingConfiguration">Mapping configuration element</param>
        /// <param name="direction">Defines the direction of the exchange</param>
        /// <returns></returns>
        protected virtual List<MappingItem> ParseMappingItems(XElement mappingConfiguration, Direction direction)
        {
            List<MappingItem> items = new List<MappingItem>();

            // Items keep the document order, and an Include inserts its items at the position
            // where it appears.
            foreach (var itemConfiguration in mappingConfiguration.Elements())
            {
                MappingItem item = ParseMappingItem(itemConfiguration, direction);

                // A null result covers Include, Ignore, unknown elements and custom conversions
                // without a usable type; only Include is handled further below.
                if (item != null)
                {
                    // Standard mapping item
                    items.Add(item);
                }
                else if (string.Compare(itemConfiguration.Name.LocalName, "Include") == 0)
                {
                    // This is an include item
                    string includeName = null;

                    // An Include here is a reference: its name must match an Include element that
                    // sits next to this configuration element under the same parent. For a
                    // Mapping, that is an Include defined directly under Mappings.
                    if (itemConfiguration.Attribute("name") != null)
                    {
                        includeName = itemConfiguration.Attribute("name").Value;
                    }

                    if (string.IsNullOrEmpty(includeName))
                    {
                        throw new ArgumentException("Include configuration element should have a name");
                    }

                    // Find the element that should be included
                    var includeConfiguration = mappingConfiguration.Parent.Elements("Include").Where(x => string.Compare(x.Attribute("name").Value, includeName) == 0).FirstOrDefault();

                    // Only Include elements beside this one are searched, not the whole document,
                    // so the definition must share its parent.
                    if (includeConfiguration == null)
                    {
                        throw new ArgumentException(string.Format("Include configuration element {0} is not found", includeName));
                    }

                    // The included element is parsed as if it were a mapping body, so it can hold
                    // items and further Include references that resolve the same way.
                    items.AddRange(ParseMappingItems(includeConfiguration, direction));
                }
            }

            return items;
        }

        /// <summary>
        /// Creates a MappingItem instance configured according to the configuration element
        /// </summary>
        /// <param name="itemConfiguration">Configuration element</param>
        /// <param name="direction">The direction of the item</param>
        /// <returns>A new MappingItem instance</returns>
        protected virtual MappingItem ParseMappingItem(XElement itemConfiguration, Direction direction)
        {
            MappingItem item = null;

            // Dispatch is on the element name alone. Property, Constant and Remove depend on the
            // direction, while Conversion depends on its name attribute.
            switch (itemConfiguration.Name.LocalName)
            {
                case "Property":

                    //
                    // Generic property conversions
                    //

                    switch (direction)
                    {
                        case Direction.Import:

                            item = new ImportProperty();

                            break;

                        case Direction.Export:

                            item = new ExportProperty();

                            break;
                    }

                    break;

                case "Constant":

                    //
                    // Generic constant value
                    //

                    switch (direction)
                    {
                        case Direction.Import:

                            item = new ImportConstant();

                            break;

                        case Direction.Export:

                            item = new ExportConstant();

                            break;
                    }

                    break;

                // Named conversions do not depend on the direction, so an export conversion named
                // inside an import mapping is still created.
                case "Conversion":

                    //
                    // Explicitly defined property conversions (e.g. 'Key')
                    //

                    string conversionName = null;

                    if (itemConfiguration.Attribute("name") != null)
                    {
                        conversionName = itemConfiguration.Attribute("name").Value;
                    }

                    // A Conversion element must have a non-empty name even when it only supplies a
                    // custom type.
                    if (string.IsNullOrEmpty(conversionName))
                    {
                        throw new ArgumentException("Conversion configuration element should have a name");
                    }

                    switch (conversionName)
                    {
                        //
                        // Import
                        //

                        case "Key":

                            item = new ImportKey();

                            break;

                        case "IsIndividualAccount":

                            item = new ImportIsIndividualAccount();

                            break;

                        //
                        // Export
                        //

                        case "RtfToHtml":

                            item = new ExportAsHtml();

                            break;

                        case "ProductCodes":

                            item = new ExportProductCodes();

                            break;

                        case "ProductActivePeriod":

                            item = new ExportProductActivePeriod();

                            break;

                        case "TaxPercent":

                            item = new ExportTaxPercent();

                            break;

                        case "Price":

                            item = new ExportPrice();

                            break;

                        case "ScalePrice":

                            item = new ExportScalePrice();

                            break;

                        case "ProductIdentifiers":

                            item = new ExportProductIdentifiers();

                            break;

                        case "ProductImages":

                            item = new ExportProductImages();

                            break;

                        case "SalesDocumentAccount":

                            item = new ImportSalesDocumentAccount();

                            break;

                        case "SalesDocumentCurrency":

                            item = new ImportSalesDocumentCurrency();

                            break;

                        case "SalesDocumentPaymentMethod":

                            // This conversion and ProductWarehouseStock take the connector
                            // settings through their constructors.
                            item = new ImportSalesDocumentPaymentMethod(settings);

                            break;

                        case "SalesDocumentItemProduct":

                            item = new ImportSalesDocumentItemProduct();

                            break;

                        case "ProductGroup":

                            item = new ExportProductGroup();

                            break;

                        case "AccountGroupDiscount":

                            item = new ExportAccountDiscountType();

                            break;

                        case "CustomerKey":

                            item = new ExportCustomerKey();
                            break;

                        case "ProductGroupDiscount":

                            item = new ExportProductDiscountType();

                            break;

                        case "CacheItemText":

                            item = new ExportCacheItemText();

                            break;

                        case "ProductWarehouseStock":

                            item = new ExportProductWarehouseStock(settings);

                            break;

                        // An unrecognised name is treated as a custom conversion only when a type
                        // attribute is given; without one, the element is skipped with a trace
                        // message.
                        default:

                            //
                            // Custom (user defined) conversions
                            //

                            string type = null;

                            if (itemConfiguration.Attribute("type") != null)
                            {
                                type = itemConfiguration.Attribute("type").Value;
                            }

                            if (!string.IsNullOrEmpty(type))
                            {
                                // Type.GetType searches the calling assembly and mscorlib unless
                                // the name is assembly-qualified. When it finds nothing, item
                                // stays null and the element adds nothing, with no message.
                                Type customType = Type.GetType(type);

                                if (customType != null)
                                {
                                    try
                                    {
                                        // A constructor that takes settings is preferred.
                                        // Otherwise the public parameterless constructor is used.
                                        item = TryCreateMappingWithSettings(customType);

                                        if (item == null)
                                        {
                                            item = (MappingItem)Activator.CreateInstance(customType);
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        // Activator wraps exceptions thrown by the constructor in
                                        // a TargetInvocationException, so the inner message is the
                                        // useful one. A failed cast to MappingItem, or a missing
                                        // parameterless constructor, has no inner exception, so
                                        // its own message is reported.
                                        throw new ArgumentException(string.Format("Failed to create a custom conversion type [{0}]: {1}", type, ex.InnerException != null ? ex.InnerException.Message : ex.Message));
                                    }
                                }
                            }
                            else
                            {
                                ts.TraceEvent(TraceEventType.Information, 0, "Configuration element conversion with name [{0}] has been skipped", conversionName);
                            }

                            break;
                    }

                    break;

                case "Remove":

                    switch (direction)
                    {
                        case Direction.Import:
                            item = new ImportRemoveItem();

                            break;
                        case Direction.Export:
                            item = new ExportRemoveItem();

                            break;
                    }

                    break;

                // Ignore produces no item. Because it is not Include either, ParseMappingItems
                // drops it without a trace message.
                case "Ignore":

                    break;

                // Returning null here lets ParseMappingItems handle the Include without the
                // "skipped" trace that the default case writes.
                case "Include":

                    //
                    // Simply to avoid output
                    //

                    break;

                default:

                    ts.TraceEvent(TraceEventType.Information, 0, "Configuration element [{0}] has been skipped", itemConfiguration.Name.LocalName);

                    break;
            }

            if (item != null)
            {
                // Every created item reads its own arguments from the same element. Load runs
                // outside the try block, so its exceptions reach the caller unwrapped, custom
                // types included.
                item.Load(itemConfiguration);
            }

            return item;
        }

        private MappingItem TryCreateMappingWithSettings(Type mappingType)
        {
            // Only public constructors are considered. The first one with exactly one parameter of
            // one of the three settings types is used.
            foreach (var constructor in mappingType.GetConstructors())
            {
                var parameters = constructor.GetParameters();

                if (parameters.Length == 1)
                {
                    var parameterType = parameters[0].ParameterType;
                    // The parameter type must be exactly one of these three types. A constructor
                    // that takes a base type such as object, or a subtype of ConnectorSettings, is
                    // not chosen here.
                    if (parameterType.Equals(typeof(ConnectorSettings)) ||
                        parameterType.Equals(typeof(IImportConnectorSettings)) ||
                        parameterType.Equals(typeof(IExportConnectorSettings)))
                    {
                        return (MappingItem)Activator.CreateInstance(mappingType, settings);
                    }
                }
            }

            // Null tells the caller to fall back to the parameterless constructor.
            return null;
        }

        //
        // Mapping shortcuts
        // Used for clear and readable code
        //

        public Mapping GetCategoryMapping()
        {
            // Each shortcut throws KeyNotFoundException when the loaded files define no mapping
            // with that name.
            return m_Mappings["Category"];
        }

        public Mapping GetDiscountMapping()
        {
            return m_Mappings["Discount"];
        }

        public Mapping GetDebtorPriceMapping()
        {
            return m_Mappings["DebtorPrice"];
        }

        public Mapping GetProductOptionMapping()
        {
            return m_Mappings["ProductOption"];
        }

        public Mapping GetProductMapping()
        {
            return m_Mappings["Product"];
        }

        public Mapping GetIndividualAccountMapping()
        {
            return m_Mappings["IndividualAccount"];
        }

        public Mapping GetCompanyAccountMapping()
        {
            return m_Mappings["CompanyAccount"];
        }

        public Mapping GetContactMapping()
        {
            return m_Mappings["Contact"];
        }

        public Mapping GetSalesDocumentMapping()
        {
            return m_Mappings["SalesDocument"];
        }

        public Mapping GetSalesDocumentItemMapping()
        {
            return m_Mappings["SalesDocumentItem"];
        }
    }
}
