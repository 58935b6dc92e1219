/*
 * Base class for one configured step of a mapping. Subclasses read their arguments from an XML
 * element in Load, name the business properties they write in DestinationProperties, and do the
 * work in one of the two Execute overloads. Match compares destination property lists, and Mapping
 * relies on it both to reject duplicates and to decide what a merge replaces. The Load helpers
 * read named InArgument or OutArgument child elements, or an attribute of a named child, and throw
 * when a required value is missing or empty.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Xml.Linq;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Mapping
{
    public abstract class MappingItem
    {
        /// <summary>
        /// Uses the same source name as Mapping and MappingRepository, so all three share one trace
        /// configuration.
        /// </summary>
        protected static TraceSource ts = new TraceSource("Connectivity.EShop");

        public abstract void Load(XElement element);

        protected Portal Portal
        {
            // Reads the current portal instance on each access rather than keeping it.
            get { return Portal.CurrentInstance; }
        }

        /// <summary>
        /// Returns a list of BusinessObject property names affected by the mapping item
        /// They are used to match mapping items, e.g. when ensuring that there's no duplicate configuration
        /// for the same property, and when merging mappings.
        /// </summary>
        public virtual IEnumerable<string> DestinationProperties
        {
            get
            {
                // The empty default makes an item invisible to duplicate detection and merge
                // matching.
                return new string[] { };
            }
        }

        public virtual bool Match(MappingItem other)
        {
            if (other == null)
            {
                throw new ArgumentNullException("other");
            }

            // return true if there are destination properties and they are identical
            if (DestinationProperties.Count() > 0 && DestinationProperties.SequenceEqual(other.DestinationProperties))
            {
                return true;
            }

            return false;
        }

        public override string ToString()
        {
            // For example
            // "ImportSalesDocumentItemProduct:SalesDocumentItem_Product_ID,SalesDocumentItem_ProductVariant_ID".
            // The Mapping error and trace messages rely on this text.
            return this.GetType().Name + ":" + String.Join(",", this.DestinationProperties);
        }

        /// <summary>
        /// Both Execute overloads throw unless overridden, so each subclass implements the overload
        /// its caller uses.
        /// </summary>
        public virtual void Execute(BusinessItem bi, IShopData data, ExecutionContext context)
        {
            throw new NotImplementedException();
        }

        public virtual void Execute(Table table, int index, IShopData data, ExecutionContext Context)
        {
            throw new NotImplementedException();
        }

        protected string LoadInArgument(XElement element, string argumentName, bool required)
        {
            return LoadArgument(element, "InArgument", argumentName, required);
        }

        protected string LoadOutArgument(XElement element, string argumentName, bool required)
        {
            return LoadArgument(element, "OutArgument", argumentName, required);
        }

        protected string LoadArgument(XElement element, string elementName, string argumentName, bool required)
        {
            string argument = null;

            // The first child with the given element name whose name attribute equals
            // argumentName, compared case-sensitively, wins. For <InArgument
            // name="shopProduct">Code</InArgument>, asking for "shopProduct" returns "Code".
            foreach (XElement argumentX in element.Elements(elementName))
            {
                if (argumentX.Attribute("name") != null &&
                    argumentX.Attribute("name").Value == argumentName)
                {
                    argument = argumentX.Value; break;
                }
            }

            // Required arguments must be non-empty. An optional argument that is missing comes
            // back as null, and one that is present but empty comes back as "".
            if (required && string.IsNullOrEmpty(argument))
            {
                throw new ArgumentException(string.Format("{0} configuration element requires [{1}] element with name [{2}]", this.GetType().Name, elementName, argumentName));
            }

            return argument;
        }

        protected string LoadAttribute(XElement element, string elementName, string attributeName, bool required)
        {
            string attribute = null;

            // Only the first child with that element name is examined, even if later ones carry
            // the attribute.
            XElement itemX = element.Element(elementName);

            if (itemX != null && itemX.Attribute(attributeName) != null)
            {
                attribute = itemX.Attribute(attributeName).Value;
            }

            if (required && string.IsNullOrEmpty(attribute))
            {
                throw new ArgumentException(string.Format("{0} configuration element requires [{1}] element with attribute [{2}]", this.GetType().Name, elementName, attributeName));
            }

            return attribute;
        }
    }
}
