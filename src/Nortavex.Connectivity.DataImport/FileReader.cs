/*
 * Serves as the base for readers whose input is a file named by the Path element of the reader
 * configuration. When a RenameFile element is present, Open moves the file to a timestamped
 * ".locked" name before reading. Once end of data is reached, Confirm moves it to a final name
 * built from the RenameFile pattern, or back to the original path when the pattern is empty.
 * Subclasses must read from m_TemporaryFileName and set m_EndOfData.
 */
using System;
using System.IO;
using System.Xml.Linq;

namespace Nortavex.Connectivity.DataImport
{
    public abstract class FileReader : Reader, IDisposable
    {
        protected string m_Filename;
        protected string m_TemporaryFileName;
        protected bool m_EndOfData = false;

        public FileReader(DataImportConfig config) : base(config)
        {
            XElement x = config.ReaderElement.Element("Path");
            if (x != null)
            {
                m_Filename = x.Value;
            }
        }

        protected override void AddSpecificConfigurationSettings(XElement readerElement)
        {
            readerElement.Add(new XElement("Path", m_Filename));
            if (RenameFile)
            {
                readerElement.Add(new XElement("RenameFile", m_Config.ReaderElement.Element("RenameFile").Value));
            }
        }

        /// <summary>
        /// The element's presence alone enables renaming, even when it is empty.
        /// </summary>
        protected bool RenameFile => (m_Config.ReaderElement.Element("RenameFile") != null);

        public override void Open()
        {
            if (string.IsNullOrEmpty(m_Filename))
            {
                throw new InvalidOperationException("File reader requires a valid path to be openned!");
            }

            m_TemporaryFileName = m_Filename;
            if (RenameFile)
            {
                _OnAction(this, string.Format("Renaming file '{0}'....", m_Filename));
                // For example, "in.csv" becomes "in.csv.<yyyy-MM-dd_HH-mm-ss>.locked", so the file
                // is set aside while it is read.
                m_TemporaryFileName += string.Format(".{0:yyyy-MM-dd_HH-mm-ss}.locked", DateTime.Now);
                File.Move(m_Filename, m_TemporaryFileName);
            };
        }

        public override void Confirm()
        {
            base.Confirm();
            
            // Renames at most once, because afterwards m_TemporaryFileName equals m_Filename and
            // later Confirm calls do nothing.
            if (RenameFile && m_EndOfData && (m_TemporaryFileName != m_Filename))
            {
                if (this.Opened)
                {
                    this.Close();
                }
                
                var filename = m_Filename;
                var config = m_Config.ReaderElement.Element("RenameFile").Value;
                if (!string.IsNullOrEmpty(config))
                {
                    var name = Path.GetFileNameWithoutExtension(m_Filename);
                    var dir = Path.GetDirectoryName(m_Filename);
                    var extension = Path.GetExtension(m_Filename);

                    // For example, the pattern "{filename}_done{extension}" applied to
                    // C:\in\data.csv gives C:\in\data_done.csv, since the extension keeps its dot.
                    // Only the first {datetime:...} token is expanded, using the current time.
                    config = config.Replace("{filename}", name);
                    var datetimeStart = config.IndexOf("{datetime:");
                    if (datetimeStart >= 0)
                    {
                        var datetimeEnd = config.IndexOf('}', datetimeStart);
                        if (datetimeEnd > datetimeStart)
                        {
                            // The 10 skips the characters of "{datetime:", so the format is the
                            // text up to the next '}'.
                            var format = config.Substring(datetimeStart + 10, datetimeEnd - 10 - datetimeStart);
                            config = config.Substring(0, datetimeStart) + DateTime.Now.ToString(format) + config.Substring(datetimeEnd + 1);
                        }
                    }
                    config = config.Replace("{extension}", extension);
                    filename = Path.Combine(dir, config);
                }

                // With an empty pattern, filename is still the original path, so the locked file
                // is moved back to where it came from.
                File.Move(m_TemporaryFileName, filename);
                m_TemporaryFileName = m_Filename;
            }
        }
    }
}
