/*
 * IShopData built from one XML element. At construction, each leaf child element is copied into a
 * name-to-value dictionary, so later changes to the XML are not seen through the indexer. Access
 * by index is not supported, and access by name reads and writes only the copied dictionary.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    #region Usings

    using System.Collections.Generic;
    using System.Linq;
    using System;
    using System.Xml.Linq;

    #endregion

    public class ImportXmlElementShopData : IShopData
    {
        private Dictionary<string, string> m_Values;

        private XElement m_XmlElement;

        public ImportXmlElementShopData(XElement e)
        {
            m_XmlElement = e;
            m_Values = new Dictionary<string, string>();
            // Only children without child elements are taken. For a parent with an Id child
            // holding 5 and a Lines child that contains Line children, only Id is copied. Two
            // children with the same local name make Dictionary.Add throw ArgumentException.
            foreach (var element in e.Elements().Where(x => !x.HasElements))
            {
                m_Values.Add(element.Name.LocalName, element.Value);
            }
        }

        public XElement XmlElement
        {
            get { return m_XmlElement; }
        }

        #region Implementation of IShopData

        /// <summary>
        /// Set or Get the data value by index
        /// </summary>
        public string this[int i]
        {
            get { throw new System.NotSupportedException(); }
            set { throw new System.NotSupportedException(); }
        }

        /// <summary>
        /// Set or Get the data value by the name
        /// </summary>
        public string this[string name]
        {
            get
            {
                // An unknown name throws ArgumentException that gives the number of copied values,
                // rather than a KeyNotFoundException.
                if (!m_Values.ContainsKey(name))
                {
                    throw new ArgumentException(String.Format("Name [{0}] is not found in the imported collection. Collection has [{1}] elements.", name, m_Values.Count));
                }
                return m_Values[name];
            }
            set
            {
                // Adds the name or overwrites its value, so a value set here can be read back even
                // if the XML never had that name.
                m_Values[name] = value;
            }
        }

        #endregion
    }
}
