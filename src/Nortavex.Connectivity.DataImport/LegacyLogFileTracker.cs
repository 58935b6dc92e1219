/*
 * Writes a plain-text import log for one data-import run by overriding the tracker callbacks. The
 * constructor derives a timestamped log path from the reader's Path element. Open must run before
 * the import events so the shared writer exists. Each handler calls the base tracker first and
 * then writes one line. Close ends the log.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using OblaTec.BW2Browser;
using Nortavex;
using System.Xml.Linq;

namespace Nortavex.Connectivity.DataImport
{
    public class LegacyLogFileTracker : Tracker
    {
        /// <summary>
        /// Frames the header and footer blocks so the start and end of a run stand out in the log.
        /// </summary>
        const string SeparatorLine = "-----------------------------------------------------------------------";

        #region Construction

        /// <summary>
        /// The config is kept so the start handler can read the Path element again when it writes
        /// its header.
        /// </summary>
        public LegacyLogFileTracker(Portal p, DataImportConfig config)
            : base(p, config)
        {
            this.m_Config = config;

            if (config.ReaderElement.Element("Path") != null)
            {
                var path = config.ReaderElement.Element("Path").Value;
                var folder = System.IO.Path.GetDirectoryName(path);

                // The timestamp runs year, month, day, then hours, minutes and seconds to the
                // second, unlike the year-day-month pattern inside the log. For example, gateway
                // GW1 at 14:05:09 gives a name of the form ImportData_GW1_yyyyMMdd_140509.log.
                var fileName = String.Format("ImportData_{0}_{1:yyyyMMdd_HHmmss}.log", config.GatewayName, DateTime.Now);

                // Log goes next to the source file; without a Path element the name stays null and
                // Open throws.
                m_LogFileName = System.IO.Path.Combine(folder, fileName);
            }
        }
        #endregion

        #region Tracker overrides

        /// <summary>
        /// Passing false for append means an existing file with the same name is overwritten, not
        /// extended.
        /// </summary>
        public override void Open()
        {
            if (String.IsNullOrEmpty(this.m_LogFileName))
                throw new InvalidOperationException("LegacyLogFileTracker requires a valid log file name");

            // ASCII output replaces characters outside that range with question marks in the log.
            m_LogWriter = new StreamWriter(m_LogFileName, false, Encoding.ASCII);
        }

        /// <summary>
        /// Does nothing if Open never created a writer, so it can be called after a failed Open.
        /// </summary>
        public override void Close()
        {
            if (m_LogWriter != null)
                m_LogWriter.Close();
        }


        /// <summary>
        /// Needs Open to have run first, because the writer is used without a null check.
        /// </summary>
        public override void ImportStartedEventHandler(object sender, EventArgs e)
        {
            // Date pattern is year-day-month, e.g. 2 March 2024 prints as 2024-02-03.
            m_LogWriter.WriteLine("START - Log Import: {0:yyyy-dd-MM HH:mm:ss}", DateTime.Now);
            m_LogWriter.WriteLine(SeparatorLine);

            // The Path line is written only when both the reader element and its Path child exist.
            if (m_Config.ReaderElement != null)
            {
                XElement path = m_Config.ReaderElement.Element("Path");
                if (path != null)
                {
                    m_LogWriter.WriteLine("File: {0}", path.Value);
                    m_LogWriter.WriteLine(SeparatorLine);
                }
            }
        }

        public override void ImportCompletedEventHandler(object sender, EventArgs e)
        {
            // The separator comes before the end line, which closes the block the start handler
            // opened.
            m_LogWriter.WriteLine(SeparatorLine);
            m_LogWriter.WriteLine("End - Log Import: {0:yyyy-dd-MM HH:mm:ss}", DateTime.Now);
        }

        public override void AddError(object sender, string msg)
        {
            // The base call comes first, so the error reaches the tracker even when no line is
            // written.
            base.AddError(sender, msg);
            // Errors may arrive before Open or after a failed Open, so writing is skipped without
            // a writer; the item handlers below have no such check.
            if (m_LogWriter != null)
                m_LogWriter.WriteLine("An error occurred: " + "{0}", msg);
        }

        public override void ItemCreatedEventHandler(object sender, ItemImportEventArgs e)
        {
            // When e is null the base still handles the event, but no line is written. Keys are
            // joined with semicolons, so keys A and B print as A;B.
            base.ItemCreatedEventHandler(sender, e);
            // Sequence is the running total after the base increment, so the first item logged
            // shows 1.
            if (e != null)
                m_LogWriter.WriteLine("Created an item: key information [{0}], sequence [{1}]. {2}", String.Join(";", e.Keys), CreatedItems + IgnoredItems + UpdatedItems + MissedItems, e.Message);
        }

        public override void ItemUpdateEventHandler(object sender, ItemImportEventArgs e)
        {
            base.ItemUpdateEventHandler(sender, e);
            if (e != null)
                m_LogWriter.WriteLine("Updated an item: key information [{0}], sequence [{1}]. {2}", String.Join(";", e.Keys), CreatedItems + IgnoredItems + UpdatedItems + MissedItems, e.Message);
        }

        public override void ItemIgnoredEventHandler(object sender, ItemImportEventArgs e)
        {
            base.ItemIgnoredEventHandler(sender, e);
            if (e != null)
                m_LogWriter.WriteLine("Ignored an item: key information [{0}], sequence [{1}]. {2}",  String.Join(";", e.Keys), CreatedItems + IgnoredItems + UpdatedItems + MissedItems, e.Message);
        }

        public override void ItemFailedEventHandler(object sender, ItemImportEventArgs e)
        {
            base.ItemFailedEventHandler(sender, e);
            if (e != null)
                m_LogWriter.WriteLine("Failed to import an item: key information [{0}], sequence [{1}], details: {2}", String.Join(";", e.Keys), CreatedItems + IgnoredItems + UpdatedItems + MissedItems, e.Message);
        }


        #endregion

        #region Data
        /// <summary>
        /// Holds the config given to the constructor, so the handlers read the same reader element
        /// later.
        /// </summary>
        protected DataImportConfig m_Config;

        /// <summary>
        /// Stays null until Open succeeds, and every log line goes through it.
        /// </summary>
        protected StreamWriter m_LogWriter;

        /// <summary>
        /// Stays null when the config has no Path element, which makes Open throw.
        /// </summary>
        protected string m_LogFileName;
        #endregion

    }
}
