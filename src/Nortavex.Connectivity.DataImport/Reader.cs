/*
 * Abstract base for import source readers. A subclass opens its source in Open, then each ReadNext
 * call fills Data with the next chunk and returns whether it got anything. Close or Dispose
 * releases the source, and Dispose also drops the Data reference. ConfigurationXml writes the
 * reader out as a "Reader" element with the configured reader name and the type and assembly, and
 * subclasses append their own settings through AddSpecificConfigurationSettings. Progress and
 * action messages reach subscribers through OnAction and OnProgress.
 */
using System;
using System.Xml.Linq;
using Nortavex.Connectivity.DataImport;

namespace Nortavex.Connectivity.DataImport
{
    public abstract class Reader : IDisposable
    {
        #region Event handling

        public event ImportEventHandler OnAction;
        public event ImportProgressEventHandler OnProgress;

        /// <summary>
        /// Raises OnAction only when a handler is attached, so readers can report with no
        /// subscribers.
        /// </summary>
        protected void _OnAction(object sender, string msg)
        {
            if (OnAction != null)
                OnAction(sender, msg);
        }

        protected void _OnProgress(double progress, string msg)
        {
            if (OnProgress != null)
                OnProgress(progress, msg);
        }

        #endregion

        #region Construction 

        public Reader(DataImportConfig config)
        {
            m_Config = config;
        }

        #endregion

        #region Configuration

        public virtual XElement ConfigurationXml
        {
            get
            {
                // Type full name, a comma, then the short assembly name, with no version or
                // culture parts.
                string assemblyQualifiedName = this.GetType().FullName + ", " + this.GetType().Assembly.GetName().Name;

                XElement XReader = new XElement("Reader",
                    new XAttribute("name", m_Config.ReaderName),
                    new XAttribute("class", assemblyQualifiedName));

                AddSpecificConfigurationSettings(XReader);

                return XReader;
            }
        }

        protected virtual void AddSpecificConfigurationSettings(XElement readerElement)
        {

        }

        #endregion

        #region IDisposable implementation
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the disposing path does work; with disposing false nothing is released.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                Close();

                if (m_Data != null)
                    m_Data = null;
            }
        }
        #endregion

        #region Abstract methods to be implemented by sub-classes

        public abstract void Open();
        public abstract void Close();
        public abstract bool Opened { get; }
        public abstract bool ReadNext();

        #endregion
        
        #region Data
                
        public object Data
        {
            get { return m_Data; }
        }

        protected object m_Data;
        /// <summary>
        /// Running count of records read so far; subclasses update it in ReadNext.
        /// </summary>
        protected int m_ReadCount;
        protected DataImportConfig m_Config;

        #endregion
       
        #region Confirming end of read

        /// <summary>
        /// Empty hook that subclasses may override to act once reading is finished.
        /// </summary>
        public virtual void Confirm()
        {

        }

        #endregion
    }
}
