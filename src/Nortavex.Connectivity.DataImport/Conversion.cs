/*
 * Serves as the base for converters that turn one block of input into an XDocument. The
 * ConversionFile root holds a header element followed by item elements, with each value stored
 * positionally as attributes c0, c1 and so on. Convert creates a fresh document, raises start and
 * completion actions around the subclass's ExecuteConvert, and returns its result. Subclasses
 * stage rows with AddHeader and AddItem and flush them with WriteHeader and WriteItem. m_Headers
 * is never reset here, so it persists across blocks.
 */
namespace Nortavex.Connectivity.DataImport
{
    using System;
    using System.Xml.Linq;

    public abstract class Conversion
    {
        protected DataImportConfig m_Config;
        protected XDocument m_XMLData;
        protected string m_Name;
        protected int m_RecordCount;
        /// <summary>
        /// Holds the staged header. It survives across Convert calls, which lets subclasses tell
        /// the first block from later ones.
        /// </summary>
        protected string[] m_Headers;
        /// <summary>
        /// Holds the staged row until WriteItem writes it once and clears it.
        /// </summary>
        protected string[] m_Items;

        public event ImportEventHandler OnAction;
        public event ImportConversionError OnError;
        public event ImportProgressEventHandler OnProgress;

        protected readonly string CheckErrorMsg = "Input data for conversion can't be a null. Import is cancelled";
        protected readonly string XMLHeaderName = "header";
        protected readonly string XMLItemName = "item";

        public Conversion(DataImportConfig config)
        {
            m_Config = config;
            m_Name = config.ConversionName;
        }

        public XDocument XMLData => m_XMLData;
        /// <summary>
        /// Subclasses poll this between records, so setting it stops the conversion at the next
        /// record.
        /// </summary>
        public bool Canceled { get; set; }
        public string Name => m_Name;

        public virtual XElement ConfigurationXml
        {
            get
            {
                // Builds the class attribute as the type's full name plus the assembly's simple
                // name, in the form "Namespace.Type, AssemblyName".
                var conversionClass = GetType().FullName + ", " + GetType().Assembly.GetName().Name;
                var conversionXml = new XElement("Conversion", new XAttribute("name", m_Name), new XAttribute("class", conversionClass));
                AddSpecificConfigurationSettings(conversionXml);
                return conversionXml;
            }
        }

        protected virtual void AddSpecificConfigurationSettings(XElement conversionElement)
        {
            // specific conversion classes should do their own specification of properties in this method
        }

        public abstract void SetInputData(object data);

        public bool Convert()
        {
            // Each call builds a new document, so the XMLData of the previous block is replaced
            // rather than appended to.
            CreateRoot();
            _OnAction(this, m_Name + " conversion start");
            var result = ExecuteConvert();
            _OnAction(this, m_Name + " conversion complete");

            return result;
        }

        protected abstract bool ExecuteConvert();

        protected virtual void CreateRoot()
        {
            m_XMLData = new XDocument(new XElement("ConversionFile", new XAttribute("Name", m_Name)));
        }

        protected void AddHeader(string[] header)
        {
            m_Headers = header;
        }

        protected void AddItem(string[] item)
        {
            m_Items = item;
        }

        protected virtual void WriteHeader()
        {
            Write(m_Headers, XMLHeaderName);
        }

        protected virtual void WriteItem()
        {
            // Writes only a staged item, so calling WriteItem twice writes the row and counts it
            // once.
            if (m_Items != null)
            {
                Write(m_Items, XMLItemName);
                m_Items = null;
                m_RecordCount++;
            }
        }

        /// <summary>
        /// Names attributes by position: values ["a","b"] written under "item" become &lt;item
        /// c0="a" c1="b"/&gt;.
        /// </summary>
        protected void Write(string[] element, string name)
        {
            var newXElement = new XElement(name);
            for (var index = 0; index < element.Length; index++)
            {
                newXElement.Add(new XAttribute("c" + index, element[index]));
            }
            m_XMLData.Root.Add(newXElement);
        }

        protected void _OnAction(object sender, string msg)
        {
            OnAction?.Invoke(sender, msg);
        }

        protected void _OnError(object sender, string msg)
        {
            OnError?.Invoke(m_XMLData);
        }

        protected void _OnProgress(double progress, string msg)
        {
            OnProgress?.Invoke(progress, msg);
        }
    }
}
