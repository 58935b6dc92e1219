/*
 * Sends the buffered CSV rows to the shop by FTP and has the shop import them. Flush removes
 * leftover result files, uploads the buffer as the input file, sends the processing request,
 * handles the error file, downloads the OK file into a temporary folder and removes the input
 * file, reporting progress at 0, 25%, 75% and 100%. Dispose deletes that temporary folder.
 */
using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using OblaTec.BW2Browser;
using Nortavex.Connectivity.EShop.PhpepperShop;
using Nortavex.Connectivity.EShop.PhpepperShop.Connection;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters
{
    [SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly", Justification = "Sealed class, so no issue")]
    public class ShopWriter : ExportWriter
    {
        private EShopConnectorHelper m_Connection;
        private string m_RemoteFileName;
        private string m_TemporaryFileDirectory;

        public ShopWriter(EShopConnectorHelper connection, string remoteFileName)
        {
            m_Connection = connection;
            m_RemoteFileName = remoteFileName;
        }

        /// <summary>
        /// Companion files derive from the base name; e.g. "articles" gives "articles_ok.csv",
        /// "articles_err.csv", "articles_tmp.csv" and "articles_inp.csv".
        /// </summary>
        private string RemoteOKFile { get { return m_RemoteFileName + "_ok.csv";  } }
        private string RemoteErrorFile { get { return m_RemoteFileName + "_err.csv"; } }
        private string RemoteTemporaryFile { get { return m_RemoteFileName + "_tmp.csv"; } }
        private string RemoteInputFile { get { return m_RemoteFileName + "_inp.csv"; } }

        public override void Flush()
        {
            // An empty buffer means no row was written, so nothing is uploaded and no request is
            // sent.
            if (m_Content.Length > 0)
            {
                // Result files from an earlier run are removed first, so any present afterwards
                // come from this request.
                if (m_Connection.CheckFileExistsFtp(RemoteOKFile))
                {
                    m_Connection.DeleteFromFtp(RemoteOKFile);
                }
                if (m_Connection.CheckFileExistsFtp(RemoteErrorFile))
                {
                    m_Connection.DeleteFromFtp(RemoteErrorFile);
                }
                if (m_Connection.CheckFileExistsFtp(RemoteTemporaryFile))
                {
                    m_Connection.DeleteFromFtp(RemoteTemporaryFile);
                }

                ProgressChanged(new ProgressEventArgs(0, new LocalizableMessage("Uploading", "Uploading....")));

                m_Connection.UploadToFtp(EShopConnectorHelper.EShopRequestType.Data, RemoteInputFile, m_Content.ToString(), "");

                ProgressChanged(new ProgressEventArgs(0.25, new LocalizableMessage("ShopServerProcessesData", "Sending processing request....")));

                // The processing request is given the base name, not the input file name.
                m_Connection.ExecuteHttpRequest(EShopConnectorHelper.EShopRequestType.Data, m_RemoteFileName, "");

                ProgressChanged(new ProgressEventArgs(0.75, new LocalizableMessage("ShopServerProcessesData", "Processing feedback....")));

                m_Connection.DeleteErrorFileFromFtp(RemoteErrorFile, true);

                string localFile = Path.Combine(GetTemporaryFileDirectory(), RemoteOKFile);
                // The OK file lands in this writer's temporary folder, created on first use.
                m_Connection.DownloadAndDeleteFromFtp(RemoteOKFile, localFile);

                if (m_Connection.CheckFileExistsFtp(RemoteInputFile)) // The temp file allways has to be there...
                {
                    m_Connection.DeleteFromFtp(RemoteInputFile);
                }

                ProgressChanged(new ProgressEventArgs(1, new LocalizableMessage("ExportComplete", "Export complete")));
            }
            else
            {
                ts.TraceEvent(TraceEventType.Information, 0, "There are no data to export. File {0} has not been uploaded", m_RemoteFileName);
            }
        }

        private string GetTemporaryFileDirectory()
        {
            // Created once per writer under the portal temp path; the name carries a timestamp
            // down to ten-thousandths of a second, so writers started at different moments get
            // different folders.
            if (m_TemporaryFileDirectory == null)
            {
                string portalTempPath = Portal.CurrentInstance.TempPath;
                string tempDirectory = Path.Combine(portalTempPath, "EShop_" + DateTime.Now.ToString("yyyyMMddHHmmssffff"));
                System.IO.Directory.CreateDirectory(tempDirectory);
                m_TemporaryFileDirectory = tempDirectory;
            }

            return m_TemporaryFileDirectory;
        }

        public override void Dispose()
        {   
            base.Dispose();
            if (m_TemporaryFileDirectory != null)
            {
                // Guard before the recursive delete: only a folder whose path contains "EShop_" is
                // removed, otherwise InvalidOperationException is thrown.
                if (m_TemporaryFileDirectory.IndexOf("EShop_") < 0)
                {
                    throw new InvalidOperationException();
                }
                System.IO.Directory.Delete(m_TemporaryFileDirectory, true);
            }
        }
    }
}
