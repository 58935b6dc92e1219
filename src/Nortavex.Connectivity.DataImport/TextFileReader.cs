/*
 * Reads a text file line by line in blocks. The constructor takes the encoding from the reader
 * configuration's Encoding element, defaulting to ISO-8859-1. It takes the block size from
 * BlockSize unless the import is single-transaction. Open runs the base Open, then opens a
 * StreamReader on m_TemporaryFileName. Each ReadNext copies up to block-size lines into a fresh
 * MemoryStream, exposed as Data and rewound to its start. Close disposes the stream reader, and
 * the same settings are written back into the configuration XML.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using System.Xml.Linq;

namespace Nortavex.Connectivity.DataImport
{
    public class TextFileReader :FileReader, IDisposable
    {
        #region Construction

        public TextFileReader(DataImportConfig config)
            : base(config)
        {
            XElement XEncoding = config.ReaderElement.Element("Encoding");

            if (XEncoding != null)
            {
                // Encoding.GetEncoding throws for an unknown name, so a bad Encoding value makes
                // construction fail.
                m_Encoding = System.Text.Encoding.GetEncoding(XEncoding.Value);
            }
            else
            {
                m_Encoding = System.Text.Encoding.GetEncoding("ISO-8859-1");
            }

            // In single-transaction mode BlockSize is not read, so m_BlockSize stays 0 and
            // ReadNext returns the whole file as one block.
            if (!config.SingleTransaction)
            {
                XEncoding = config.ReaderElement.Element("BlockSize");
                if (XEncoding != null && !String.IsNullOrEmpty(XEncoding.Value))
                {
                    // int.Parse throws on non-numeric text; a value of 0 or below means no limit
                    // per block.
                    m_BlockSize = int.Parse(XEncoding.Value);
                }
            }
        }
        #endregion

        #region Configuration

        /// <summary>
        /// Builds additional configuration settings
        /// </summary>
        protected override void AddSpecificConfigurationSettings(XElement readerElement)
        {
            base.AddSpecificConfigurationSettings(readerElement);

            readerElement.Add(new XElement("Encoding", m_Encoding.HeaderName));
            // Writes the effective block size, which is 0 when none was configured or in
            // single-transaction mode.
            readerElement.Add(new XElement("BlockSize", m_BlockSize));
        }

        #endregion

        #region Iterating through text file 

        /// <summary>
        /// Reads next block of data from text file. 
        /// </summary>
        public override bool ReadNext()
        {
            // Once the last line has been seen, further calls return false without touching the
            // reader.
            if (m_EndOfData)
                return false;

            if (!Opened)
            {
                throw new InvalidOperationException("File reader should be opened first");
            }

            int InitialReadCount = m_ReadCount;

            // The limit is relative to records already read: with m_ReadCount 200 and block size
            // 100, lines are read until the count reaches 300.
            int MaxRecord = m_BlockSize > 0 ? m_ReadCount + m_BlockSize : int.MaxValue;

            // A new stream on every call, so the previous block in Data is replaced, not appended
            // to.
            m_Data = new MemoryStream();

            // The writer is left undisposed because disposing it would also close the MemoryStream
            // that Data exposes.
            StreamWriter writer = new StreamWriter(m_Data as MemoryStream);

            do
            {
                string Line = m_StreamReader.ReadLine();
                // End of file: the flag makes the next call return false, but lines already
                // written in this block are still returned.
                if (Line == null)
                {
                    m_EndOfData = true;
                    break;
                }

                writer.WriteLine(Line);

                m_ReadCount++;
            }
            while (m_ReadCount < MaxRecord);

            // Flush before rewinding so the buffered lines reach the stream and consumers read
            // from its start.
            writer.Flush();
            (m_Data as MemoryStream).Position = 0;
            // True if this call read at least one line. With block size 100 and 250 lines, calls
            // return 100, 100 and 50 lines, then false.
            return m_ReadCount > InitialReadCount;
        }
        #endregion

        #region Opening and Closing

        public override void Open()
        {
            base.Open();

            _OnProgress(0, "Opening file");
            
            // Reads from m_TemporaryFileName, which the base class sets, while the messages name
            // m_Filename.
            m_StreamReader = new StreamReader(
                m_TemporaryFileName,
                m_Encoding
                );

            _OnProgress(100, "Opening file");

            _OnAction(this, String.Format("File '{0}' is open for read", m_Filename));
        }

        public override void Close()
        {
            // The null check lets Close run more than once, and Dispose in the base class calls it
            // too.
            if (m_StreamReader != null)
            {
                m_StreamReader.Dispose();
                m_StreamReader = null;

                _OnAction(this, String.Format("File '{0}' is closed", m_Filename));
            }
        }

        /// <summary>
        /// Depends only on the stream reader, which Open sets and Close clears.
        /// </summary>
        public override bool Opened
        {
            get { return m_StreamReader != null; }
        }

        #endregion

        #region Data

        protected StreamReader m_StreamReader;
        protected System.Text.Encoding m_Encoding;

        protected int m_BlockSize;
        #endregion

    }
}
