/*
 * Conversion for input that is already XML. SetInputData copies the given XDocument and CreateRoot
 * does nothing. ExecuteConvert only reports whether that copy holds any top-level node.
 */
using System.Xml.Linq;
using System.Xml;
using System.Xml.Serialization;
using System.Linq;

namespace Nortavex.Connectivity.DataImport
{
    public class XMLConversion: Conversion
    {
        #region Construction

        public XMLConversion(DataImportConfig config)
            : base(config)
        {}

        #endregion

        #region Setting input data and creating root

        public override void SetInputData(object data)
        {
            // Copies the document so conversion does not change the caller's; input that is not an
            // XDocument becomes null through the cast.
            m_XMLData = new XDocument(data as XDocument);
        }

        protected override void CreateRoot()
        {
        }

        #endregion

        #region Executing conversion
        /// <summary>
        /// Nothing to convert here, only checks that the XML data holds any nodes
        /// </summary>
        protected override bool ExecuteConvert()
        {
            // Null when no input data has been set.
            if (m_XMLData == null)
                return false;

            _OnProgress(0, "Xml data conversion");

            // True for any document with at least one top-level node, including a lone comment.
            return m_XMLData.Nodes().Any();
        }
        #endregion
    }
}
