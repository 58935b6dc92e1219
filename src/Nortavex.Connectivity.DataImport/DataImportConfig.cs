/*
 * Wraps an Import XML element and exposes its settings as typed properties that read and write
 * child elements directly. The XElement is therefore the only state, and ToString returns it. The
 * Gateway, Tracker, Conversion and Reader sections are whole child elements identified by their
 * name and class attributes. Scalar options are child-element text converted on each access. The
 * same file defines the import exceptions and ItemUniqueId, whose equality prefers the numeric Id
 * and falls back to Guid.
 */
namespace Nortavex.Connectivity.DataImport
{
    using System;
    using System.Xml.Linq;
    using System.Collections.Generic;

    public class DataImportConfig
    {
        private XElement importElement;

        public DataImportConfig()
        {
            // The empty name attribute is created here because Name reads and writes that
            // attribute without a null check.
            importElement = new XElement("Import", new XAttribute("name", ""));
        }

        public DataImportConfig(XElement importElement)
        {
            this.importElement = importElement;
        }


        #region Helper functions for XML access
        /// <summary>
        /// Creates the child element on first set and overwrites its text afterwards. The value is
        /// stored through ToString, so true becomes "True", which GetElementValue and Enum.Parse
        /// read back.
        /// </summary>
        private void SetElementValue<T>(string name, T value)
        {
            XElement node = importElement.Element(name);
            if (node == null)
            {
                node = new XElement(name);
                importElement.Add(node);
            }
            if (value != null)
            {
                node.Value = value.ToString();
            }
            else
            {
                node.Value = null;
            }
        }

        /// <summary>
        /// A missing element yields default(T), meaning false for the bool options and 0 for
        /// BatchSize. Present text goes through Convert.ChangeType, so "True" becomes true and "50"
        /// becomes 50, while text that cannot convert throws.
        /// </summary>
        private T GetElementValue<T>(string name)
        {
            XElement node = importElement.Element(name);
            if (node == null)
            {
                return default(T);
            }
            return (T)Convert.ChangeType(node.Value, typeof(T));
        }

        /// <summary>
        /// Tolerates nulls: a missing element or attribute gives null, so GatewayName is null when
        /// there is no Gateway section.
        /// </summary>
        private string GetElementAttribute(XElement e, string name)
        {
            if (e == null)
            {
                return null;
            }

            XAttribute attribute = e.Attribute(name);
            if (attribute == null)
            {
                return null;
            }
            return attribute.Value;
        }

        private string GetElementName(XElement e)
        {
            return GetElementAttribute(e, "name");
        }

        private string GetElementClass(XElement e)
        {
            return this.GetElementAttribute(e, "class");
        }

        private XElement GetElement(string name)
        {
            return importElement.Element(name);
        }

        /// <summary>
        /// Replaces the named child. Any existing element is removed first, and a null value simply
        /// leaves it removed. A value with a different local name throws after the removal, so a
        /// rejected assignment leaves no element of that name.
        /// </summary>
        private void SetElement(string name, XElement value)
        {
            XElement e = importElement.Element(name);
            if (e != null)
            {
                e.Remove();
            }

            if (value != null)
            {
                if (value.Name.LocalName != name)
                {
                    throw new ArgumentException(
                        string.Format("Cannot assign import configuration element. Expected element name: {0}, assigned: {1}", name, value.Name.LocalName)
                    );
                }
                importElement.Add(value);
            }

        }

        #endregion

        #region Custom elements - gateway, conversion, reader...
        //Custom elements - gateway, conversion, reader...

        public string GatewayName => GetElementName(GatewayElement);

        public string GatewayClass => GetElementClass(GatewayElement);

        /// <summary>
        /// Returns the live element rather than a copy, so edits made through it change this
        /// configuration.
        /// </summary>
        public XElement GatewayElement
        {
            get => GetElement("Gateway");
            set => SetElement("Gateway", value);
        }


        public string TrackerName => GetElementName(TrackerElement);

        public string TrackerClass => GetElementClass(TrackerElement);

        public XElement TrackerElement
        {
            get => GetElement("Tracker");
            set => SetElement("Tracker", value);
        }


        public string ConversionName => GetElementName(ConversionElement);

        public string ConversionClass => GetElementClass(ConversionElement);

        public XElement ConversionElement
        {
            get => GetElement("Conversion");
            set => SetElement("Conversion", value);
        }


        public string ReaderName => GetElementName(ReaderElement);

        public string ReaderClass => GetElementClass(ReaderElement);

        public XElement ReaderElement
        {
            get => GetElement("Reader");
            set => SetElement("Reader", value);
        }

        #endregion

        #region Common config elements

        /// <summary>
        /// Assumes the wrapped element has a name attribute, which the default constructor
        /// guarantees.
        /// </summary>
        public string Name
        {
            get => importElement.Attribute("name").Value;
            set => importElement.Attribute("name").Value = value;
        }

        /// <summary>
        /// A missing element means OverrideExistingData. Present text is parsed ignoring case, so
        /// "overrideexistingdata" works, while unknown names throw.
        /// </summary>
        public ImportOption Option
        {
            get
            {
                var val = importElement.Element("CreateUpdateOption");
                if (val == null)
                {
                    return ImportOption.OverrideExistingData;
                }
                return (ImportOption)Enum.Parse(typeof(ImportOption), importElement.Element("CreateUpdateOption").Value, true);
            }
            set => SetElementValue<ImportOption>("CreateUpdateOption", value);
        }

        /// <summary>
        /// Reads as false when the element is absent.
        /// </summary>
        public bool CancelOnError
        {
            get => GetElementValue<bool>("CancelOnError");
            set => SetElementValue<bool>("CancelOnError", value);
        }

        public bool SingleTransaction
        {
            get => GetElementValue<bool>("SingleTransaction");
            set => SetElementValue<bool>("SingleTransaction", value);
        }

        /// <summary>
        /// Reads as 0 when the element is absent.
        /// </summary>
        public int BatchSize
        {
            get => this.GetElementValue<int>("BatchSize");
            set => SetElementValue<int>("BatchSize", value);
        }

        public bool ActivationAfterImport
        {
            get => this.GetElementValue<bool>("ActivationAfterImport");
            set => this.SetElementValue<bool>("ActivationAfterImport", value);
        }

        
        #endregion

        public override string ToString()
        {
            // importElement is null only when a null element was passed to the constructor.
            if(importElement == null)
            {
                return null;
            }
            return importElement.ToString(SaveOptions.None);
        }
    }

    /// <summary>
    /// Serves as the base for import failures. The cancelled subclass is the one DataImport.Import
    /// records without rethrowing.
    /// </summary>
    public class DataImportException : Exception
    {
        public DataImportException() { }

        public DataImportException(string message) : base(message) { }
    }

    public class DataImportCancelledException : DataImportException
    {
        public DataImportCancelledException() { }

        public DataImportCancelledException(string message) : base(message) { }
    }

    /// <summary>
    /// Identifies an item by numeric Id, with Boid and Guid carried alongside. Changed takes no
    /// part in equality or hashing.
    /// </summary>
    public class ItemUniqueId
    {
        public readonly long Id;
        public readonly long Boid;
        public readonly string Guid;
        public readonly bool Changed;

        public ItemUniqueId(long id) : this(id, 0, null) { }

        /// <summary>
        /// Changed is assigned after the chained constructor, which leaves Boid at 0 and Guid null.
        /// </summary>
        public ItemUniqueId(long id, bool changed) : this(id, 0, null) { Changed = changed; }

        public ItemUniqueId(long id, long boid, string guid)
        {
            Id = id;
            Boid = boid;
            Guid = guid;
        }

        public ItemUniqueId(long id, long boid, string guid, bool changed)
        {
            Id = id;
            Boid = boid;
            Guid = guid;
            Changed = changed;
        }

        /// <summary>
        /// Differing Ids are unequal, and equal non-zero Ids are equal whatever their Guids. When
        /// both Ids are 0, the Guids must match and be non-null: (0,"a") equals (0,"a"), but two
        /// ids with Id 0 and null Guid are unequal.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            var uniqueId = obj as ItemUniqueId;
            if (uniqueId == null)
            {
                return false;
            }

            if (Id != uniqueId.Id)
            {
                return false;
            }

            if (Id != 0)
            {
                return true;
            }

            return this.Guid == uniqueId.Guid && Guid != null;
        }

        /// <summary>
        /// This typed overload applies the same rule and is the one operator == calls.
        /// </summary>
        public bool Equals(ItemUniqueId aUniqueId)
        {
            if (aUniqueId == null)
            {
                return false;
            }

            if (Id != aUniqueId.Id)
            {
                return false;
            }

            if (Id != 0)
            {
                return true;
            }

            return this.Guid == aUniqueId.Guid && Guid != null;
        }

        public static bool operator ==(ItemUniqueId a, ItemUniqueId b)
        {
            // The reference check comes first, so the same instance compares equal through == even
            // when Id is 0 and Guid is null.
            if ((object)a == (object)b)
            {
                return true;
            }

            if ((object)a == null || (object)b == null)
            {
                return false;
            }

            return a.Equals(b);
        }

        public static bool operator !=(ItemUniqueId a, ItemUniqueId b)
        {
            return !(a == b);
        }

        /// <summary>
        /// Non-zero Id is truncated to int, otherwise the Guid hash is used, e.g. Id 5 gives 5.
        /// </summary>
        public override int GetHashCode()
        {
            return (int)(Id != 0 ? Id : (Guid != null ? Guid.GetHashCode() : 0));
        }
    }
}
