/*
 * Obtains one shop data file for import and writes it to a private temporary directory for a
 * reader to open. The data comes either from bytes already stored in a DataExchangeRecord or from
 * the shop server. The record keeps the downloaded bytes and the exchange state, so a later Load
 * replays them without asking the server again. LoadNext completes the current record and moves on
 * to the next one, and Dispose deletes the temporary directory.
 */
using System.Diagnostics;
using System.IO;
using OblaTec.BW2Browser;
using Nortavex.Diagnostics;

#pragma warning disable 618

namespace Nortavex.Connectivity.EShop.PhpepperShop.ImportReaders
{
   public class RetrieveDataFile : IRetrieveDataFile
   {
      private static TraceSource ts = new TraceSource("Connectivity.EShop");

      private EShopConnectorHelper m_Connection;
      private string m_RemoteFileName;
      private string m_RemoteFileExtension;
      private DataExchangeRecord m_ReaderState;
      private string m_TemporaryFileDirectory;

      public bool ReadExistingData { get; private set; }
      public string TemporaryFilePath { get; private set; }

      private string RemoteOutFile => $"{m_RemoteFileName}_out{m_RemoteFileExtension}";

      private string RemoteErrorFile => $"{m_RemoteFileName}_err{m_RemoteFileExtension}";

      public RetrieveDataFile(EShopConnectorHelper connection, DataExchangeRecord state, string remoteFileName, string remoteFileExtension)
      {
         m_Connection = connection;
         m_RemoteFileName = remoteFileName;
         m_RemoteFileExtension = remoteFileExtension;
         m_ReaderState = state;
      }

      /// <summary>
      /// ReadExistingData is true when the data came from the record or from a file already waiting
      /// on the server, and false for a freshly requested file. Readers use it to decide whether
      /// another file may follow.
      /// </summary>
      public void Load()
      {
         ReadExistingData = false;
         if (m_ReaderState.HasData)
         {
            TemporaryFilePath = Path.Combine(GetTemporaryFileDirectory(), RemoteOutFile);
            File.WriteAllBytes(TemporaryFilePath, m_ReaderState.LoadData());
            ReadExistingData = true;
         }
         else
            RetrieveData();
      }

      public void Confirm()
      {
         m_ReaderState.State = DataExchangeState.ProcessingComplete;
         m_ReaderState.Save();
      }

      public void LoadNext()
      {
         Confirm();

         m_ReaderState = m_ReaderState.CreateNext();
         Load();
      }

      private void RetrieveData()
      {
         // Any old error file is removed before new data is looked for or requested.
         m_Connection.DeleteErrorFileFromFtp(RemoteErrorFile, false);

         if (m_Connection.CheckFileExistsFtp(RemoteOutFile))
         {
            if (m_ReaderState.State == DataExchangeState.RequestSent)
               ts.TraceEvent(TraceEventType.Information, 0, "There is a data file on the server: {0}. Downloading....", RemoteOutFile);
            else
               ts.TraceEvent(TraceEventType.Warning, 1, "Check state before requesting data: there is a data file on the server: {0}. Downloading....", RemoteOutFile);
            DownloadData();
            ReadExistingData = true;

         }
         else
         {
            ts.TraceEvent(TraceEventType.Information, 0, "Requesting file {0} ....", m_RemoteFileName);
            // The state is saved as RequestSent once the request returns. The download follows
            // directly, with no wait or existence check in between.
            m_Connection.ExecuteHttpRequest(EShopConnectorHelper.EShopRequestType.Data, m_RemoteFileName, string.Empty);

            m_ReaderState.State = DataExchangeState.RequestSent;
            m_ReaderState.Save();

            DownloadData();
         }
      }

      private void DownloadData()
      {
         TemporaryFilePath = Path.Combine(GetTemporaryFileDirectory(), RemoteOutFile);
         m_Connection.DownloadFromFtp(RemoteOutFile, TemporaryFilePath);
         // The bytes are saved to the record before the remote file is deleted, so the data
         // survives in the record once it is gone from the server.
         m_ReaderState.SaveData(File.ReadAllBytes(TemporaryFilePath));
         m_Connection.DeleteFromFtp(RemoteOutFile);
      }

      /// <summary>
      /// Created on first use and reused for the lifetime of the instance; its name carries a
      /// timestamp down to ten-thousandths of a second.
      /// </summary>
      private string GetTemporaryFileDirectory()
      {
         if (m_TemporaryFileDirectory == null)
         {
            string directory = Path.Combine(Portal.CurrentInstance.TempPath, "EShop_" + System.DateTime.Now.ToString("yyyyMMddHHmmssffff"));
            Directory.CreateDirectory(directory);
            m_TemporaryFileDirectory = directory;
         }

         return m_TemporaryFileDirectory;
      }

      public void Dispose()
      {
         if (m_TemporaryFileDirectory != null)
         {
            // The deletion is recursive, so it is refused unless the path contains the EShop_
            // marker.
            if (m_TemporaryFileDirectory.IndexOf("EShop_") < 0)
               throw new System.InvalidOperationException();

            Directory.Delete(m_TemporaryFileDirectory, true);
         }
      }
   }
}
