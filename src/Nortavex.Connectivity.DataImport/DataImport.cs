/*
 * Runs one import: a Reader yields input blocks, the Conversion turns each block into XML, and the
 * gateway imports that XML. Meanwhile a Tracker records counts, messages and errors. Import wires
 * the components' events to the tracker and to OnImportProgress, then loops read, convert, import
 * and confirm until data ends or Cancel is called. After the checks, a finally block unhooks the
 * handlers, disposes the reader and closes the tracker. The reader must not already be open,
 * because Import controls its lifecycle.
 */
using System;
using OblaTec.BW2Browser;

namespace Nortavex.Connectivity.DataImport
{
    public class DataImport
    {
        /// <summary>
        /// These counts come straight from the tracker, which the gateway's item events update.
        /// </summary>
        public int CreatedItems => m_Tracker.CreatedItems;
        public int UpdatedItems => m_Tracker.UpdatedItems;
        public int IgnoredItems => m_Tracker.IgnoredItems;
        public int MissedItems => m_Tracker.MissedItems;

        public event ImportProgressEventHandler OnImportProgress;

        private DataImportConfig m_Config;
        private Portal m_Portal;
        private Tracker m_Tracker;
        private Reader m_Reader;
        private Conversion m_Conversion;
        private IGateway m_Gateway;

        private bool m_Canceled;

        public DataImport(Portal p, DataImportConfig config, IGateway gateway, Conversion conversion, Reader reader, Tracker tracker)
        {
            m_Config = config;
            m_Gateway = gateway;
            m_Conversion = conversion;
            m_Reader = reader;
            m_Tracker = tracker;
            m_Portal = p;
        }

        /// <summary>
        /// Must mirror UnsetEventHandlers exactly. A handler added here but not removed there keeps
        /// the tracker attached to that component after the import ends.
        /// </summary>
        public void SetEventHandlers()
        {
            m_Reader.OnAction += m_Tracker.AddInformation;
            m_Reader.OnProgress += ProgressUpdate;
            
            m_Conversion.OnAction += m_Tracker.AddInformation;
            m_Conversion.OnProgress += ProgressUpdate;

            m_Gateway.OnAction += m_Tracker.AddInformation;
            m_Gateway.OnError += m_Tracker.AddError;
            m_Gateway.OnProgress += ProgressUpdate;
            m_Gateway.OnCreateItem += m_Tracker.ItemCreatedEventHandler;
            m_Gateway.OnUpdateItem += m_Tracker.ItemUpdateEventHandler;
            m_Gateway.OnIgnoreItem += m_Tracker.ItemIgnoredEventHandler;
            m_Gateway.OnMissItem += m_Tracker.ItemFailedEventHandler;
        }

        public void UnsetEventHandlers()
        {
            m_Reader.OnAction -= m_Tracker.AddInformation;
            m_Reader.OnProgress -= ProgressUpdate;

            m_Conversion.OnAction -= m_Tracker.AddInformation;
            m_Conversion.OnProgress -= ProgressUpdate;

            m_Gateway.OnAction -= m_Tracker.AddInformation;
            m_Gateway.OnError -= m_Tracker.AddError;
            m_Gateway.OnProgress -= ProgressUpdate;
            m_Gateway.OnCreateItem -= m_Tracker.ItemCreatedEventHandler;
            m_Gateway.OnUpdateItem -= m_Tracker.ItemUpdateEventHandler;
            m_Gateway.OnIgnoreItem -= m_Tracker.ItemIgnoredEventHandler;
            m_Gateway.OnMissItem -= m_Tracker.ItemFailedEventHandler;
        }

        /// <summary>
        /// Forwards every component's progress unchanged, so the reported percentage restarts as
        /// control moves between reader, conversion and gateway.
        /// </summary>
        private void ProgressUpdate(double progress, string msg)
        {
            OnImportProgress?.Invoke(progress, msg);
        }

        /// <summary>
        /// Setting the component flags stops their record loops. m_Canceled stops the block loop
        /// after the current block and skips the final Confirm.
        /// </summary>
        public void Cancel()
        {
            m_Conversion.Canceled = true; 
            m_Gateway.Canceled = true;
            m_Canceled = true;
        }

        public void Import()
        {
            // These checks run before the try block, so a missing component throws without opening
            // the tracker.
            if (m_Config == null)
            {
                throw new InvalidOperationException("Configuration is missing");
            }

            if (m_Conversion == null)
            {
                throw new InvalidOperationException("Conversion is missing");
            }

            if (m_Reader == null)
            {
                throw new InvalidOperationException("Reader is missing");
            }

            if (m_Gateway == null)
            {
                throw new InvalidOperationException("Gateway is missing");
            }

            if (m_Reader.Opened)
            {
                throw new InvalidOperationException("Data import needs to control its' reader");
            }

            try
            {
                m_Tracker.Open();
                SetEventHandlers();
                m_Tracker.ImportStartedEventHandler(this, null);

                m_Reader.Open();
                // Cancellation is only checked here between blocks; within a block, the conversion
                // and gateway flags handle it.
                while (!m_Canceled && m_Reader.ReadNext())
                {
                    m_Conversion.SetInputData(m_Reader.Data);
                    // A false result, meaning no input, no rows or cancelled, skips the gateway,
                    // but the block is still confirmed.
                    if (m_Conversion.Convert())
                    {
                        m_Gateway.Import(m_Conversion.XMLData);
                    }
                    m_Reader.Confirm();
                }
                // One more Confirm after the last block lets the reader act on end of data, for
                // example by renaming the input file.
                if (!m_Canceled)
                {
                    m_Reader.Confirm();
                }

                m_Tracker.ImportCompletedEventHandler(this, null);
            }
            catch(DataImportCancelledException exception)
            {
                m_Tracker.AddError(this, exception.Message);
            }
            catch (Exception exception)
            {
                m_Tracker.AddError(this, exception.Message);
                throw;
            }
            finally
            {
                // Each cleanup step has its own empty catch, so one failing step neither prevents
                // the next nor replaces the exception already in flight.
                try
                {
                    UnsetEventHandlers();
                }
                catch { }

                try
                {
                    m_Reader.Dispose();
                }
                catch { }

                try
                {
                    m_Tracker.Close();
                }
                catch { }
            }
        }
    }
}
