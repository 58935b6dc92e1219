/*
 * Reads the whole opened stream as one XML document in a single ReadNext call. It skips the line
 * blocks and block size of TextFileReader while reusing its opening, encoding and closing.
 */
using System;
using System.Linq;
using System.Xml.Linq;

namespace Nortavex.Connectivity.DataImport
{
    public class XMLFileReader : TextFileReader, IDisposable
    {
        #region Construction

        public XMLFileReader(DataImportConfig config)
            : base(config)
        {
        }
        #endregion

        #region Iterating through text file 

        /// <summary>
        /// Reads XML file data
        /// Ignores the reader settings 
        /// </summary>
        public override bool ReadNext()
        {
            if (m_EndOfData)
                return false;

            if (!Opened)
            {
                throw new InvalidOperationException("XML file should be opened first");
            }

            // XDocument.Load throws on malformed XML and reads through the StreamReader that
            // TextFileReader.Open created.
            m_Data = XDocument.Load(m_StreamReader);
            // Counts top-level nodes, not records: a document with only a root element gives 1.
            m_ReadCount = (m_Data as XDocument).Nodes().Count();
            m_EndOfData = true; // reads a whole stream

            // A zero count returns false, and since the end flag is already set, later calls also
            // return false.
            return m_ReadCount > 0;
        }
        #endregion
    }
}
