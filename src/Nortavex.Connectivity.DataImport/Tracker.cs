/*
 * Counts import outcomes and passes log messages to the "Connectivity.Import" trace source. Each
 * item handler increments one counter, and read-only properties expose the totals. Errors and
 * information are traced at their own level with event id 1. SaveXML writes a document to a file
 * named Import under the portal's temp path and traces a failure instead of throwing it. Open,
 * Close and the start and completion handlers are empty virtual hooks for subclasses.
 */
using System;
using System.IO;
using System.Diagnostics;
using System.Xml.Linq;
using OblaTec.BW2Browser;
using Nortavex;

namespace Nortavex.Connectivity.DataImport
{
    public class Tracker
    {
        /// <summary>
        /// Static, so every Tracker instance shares one trace source; output goes wherever its
        /// listeners are configured.
        /// </summary>
        public static TraceSource ts = new TraceSource("Connectivity.Import");

        #region Construction

        public Tracker(Portal portal, DataImportConfig config)
        {
            m_Portal = portal;
        }

        #endregion

        #region Opening and Closing

        public virtual void Open()
        {
        }
        public virtual void Close()
        {

        }

        #endregion

        #region Data storing

        public void SaveXML(XDocument xml)
        {
            // Fixed file name, so each call overwrites the file from the previous save.
            var tmpFile = Path.Combine(m_Portal.TempPath, "Import");
            try
            {
                xml.Save(tmpFile);
            }

            catch (Exception ex)
            {
                // A save failure is only traced, so the caller is not told the file was not
                // written.
                ts.TraceEvent(TraceEventType.Error, 1, ex.Message);
            }
        }

        #endregion

        #region Error logging

        public virtual void AddError(object sender, string msg)
        {
            ts.TraceEvent(TraceEventType.Error, 1, msg);
        }

        #endregion

        #region Information logging

        public virtual void AddInformation(object sender, string msg)
        {
            ts.TraceEvent(TraceEventType.Information, 1, msg);
        }

        #endregion
      
        #region Import of item tracking

        public virtual void ImportStartedEventHandler(object sender, EventArgs e)
        {

        }

        public virtual void ImportCompletedEventHandler(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// Counters are plain increments that are never reset, so they add up over the tracker's
        /// lifetime.
        /// </summary>
        public virtual void ItemCreatedEventHandler(object sender, ItemImportEventArgs e)
        {
            m_CreatedItems++;
        }

        public virtual void ItemUpdateEventHandler(object sender, ItemImportEventArgs e)
        {
            m_UpdatedItems++;
        }

        public virtual void ItemIgnoredEventHandler(object sender, ItemImportEventArgs e)
        {
            m_IgnoredItems++;
        }

        /// <summary>
        /// Failed items are counted as missed and reported through MissedItems.
        /// </summary>
        public virtual void ItemFailedEventHandler(object sender, ItemImportEventArgs e)
        {
            m_MissedItems++;
        }

        public int CreatedItems
        {
            get { return m_CreatedItems; }
        }

        public int UpdatedItems
        {
            get { return m_UpdatedItems; }
        }

        public int IgnoredItems
        {
            get { return m_IgnoredItems; }
        }

        public int MissedItems
        {
            get { return m_MissedItems; }
        }

        #endregion

        #region Data

        private Portal m_Portal;

        private int m_CreatedItems;
        private int m_UpdatedItems;
        private int m_IgnoredItems;
        private int m_MissedItems;

        #endregion

    }
}
