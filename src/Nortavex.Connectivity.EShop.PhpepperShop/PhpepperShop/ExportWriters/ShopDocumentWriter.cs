/*
 * Uploads portal documents by FTP into one remote directory, skipping files whose remote copy
 * looks current. Open lists that directory into existingDocuments; each Write records the remote
 * name, compares date and size with the listed item, and deletes then re-uploads when outdated.
 * OnUploadComplete can then remove listed files no Write named. Both collections ignore case, so
 * "A.JPG" and "a.jpg" are one file.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using OblaTec.BW2Browser;
using Nortavex.Connectivity.EShop.PhpepperShop.Connection;
using Nortavex.Connectivity.EShop.PhpepperShop.Documents;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters
{
    [SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly", Justification = "Sealed class, so no issue")]
    public class ShopDocumentWriter : ExportDocumentWriter
    {
        /// <summary>
        /// Remote files listed by Open, keyed by name; it stays empty if Open is not called or the
        /// listing fails, and then every Write uploads.
        /// </summary>
        private Dictionary<string, FtpDirectoryItem> existingDocuments;
        /// <summary>
        /// Every name passed to Write, uploaded or skipped as current; these are the remote files
        /// still wanted after the run.
        /// </summary>
        private HashSet<string> uploadedDocuments;

        protected EShopConnectorHelper Connection { get; private set; }
        protected bool DeleteNotExportedDocuments { get; set; }
        public string UploadDirectory { get; private set; }

        protected bool IsDocumentUploaded(string remoteFileName)
        {
            return uploadedDocuments.Contains(remoteFileName);
        }

        public ShopDocumentWriter(OblaTec.BW2Browser.Portal portal, EShopConnectorHelper connection, string uploadDirectory)
            : base(portal)
        {
            Connection = connection;
            existingDocuments = new Dictionary<string, FtpDirectoryItem>(StringComparer.OrdinalIgnoreCase);
            uploadedDocuments = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            UploadDirectory = uploadDirectory;
        }

        public override void Open()
        {
            base.Open();

            // Replaces the empty dictionary from the constructor with the current directory
            // listing.
            existingDocuments = LoadExistingDocuments(Connection, UploadDirectory);
        }

        protected Dictionary<string, FtpDirectoryItem> LoadExistingDocuments(EShopConnectorHelper connection, string remoteDirectory)
        {
            var result = new Dictionary<string, FtpDirectoryItem>(StringComparer.OrdinalIgnoreCase);
            try
            {
                var directoryContent = connection.ListFtpDirectory(remoteDirectory);

                foreach (var existingItem in directoryContent)
                {
                    var name = existingItem.Name;
                    //we can not skip subdirectories - we have to fix the delete flag. sample is a pdf subdirctory

                    if (string.IsNullOrEmpty(name) || name.Length <= 4)
                    {
                        // Names of four characters or fewer, such as "." or "..", are left out, so
                        // they are never compared or deleted.
                        continue;
                    }

                    // A name listed twice keeps the first item seen.
                    if (!result.ContainsKey(name))
                    {
                        result.Add(name, existingItem);
                    }
                }

                ts.Information(string.Format("Shop document writer found [{0}] items in the upload directory", directoryContent.Count())
                    + string.Format(" [{0}]. Added {1} to the local dictionary.", remoteDirectory, result.Count));
            }
            catch(Exception exception)
            {
                // On failure whatever was added before the error is returned, possibly nothing, so
                // unlisted files are simply uploaded again.
                ts.Error(exception, "Failed to retrieve the list of existing files in the upload directory [" + remoteDirectory + "]");

                //this is a soft error, we can continue the upload, as the files will be overwritten (not uploaded).
            }
            return result;
        }

        private bool IsUpToDate(Document document, string remoteFileName)
        {
            FtpDirectoryItem existingItem;
            if (existingDocuments.TryGetValue(remoteFileName, out existingItem))
            {
                // A remote file created before the document's last modification is stale.
                if (existingItem.DateCreated < document.ModificationDate)
                {
                    return false;
                }
                // Sizes more than 5% apart also count as stale; e.g. for a 1000 byte document a
                // remote size of 1060 differs by 60, over the 50 allowed. A document size of 0
                // allows no difference.
                if (Math.Abs(document.DocumentSize - existingItem.Size) > (document.DocumentSize * 0.05)) //0.05 is 5%
                {
                    ts.Information(string.Format("Document [{0}] is not up to date due to size difference [{1}] / [{2}]",
                        document.DocumentName, document.DocumentSize, existingItem.Size));
                    return false;
                }
                return true;
            }

            // A name missing from the listing is never up to date, so it is uploaded.
            return false;
        }
		
		public override bool Write(Document document, string remoteFileName)
        {
            // Recorded before the up-to-date check so skipped files are also kept by the cleanup
            // in OnUploadComplete.
            uploadedDocuments.Add(remoteFileName);
            if (IsUpToDate(document, remoteFileName))
            {
                ts.Verbose("Document [" + document.DocumentName + document.DocumentType + "], "
                    + string.Format(" id [{0}] has not been modified. Skipping...", document.DocumentId));
                return false;
            }
            FtpDirectoryItem existingItem;
            if (existingDocuments.TryGetValue(remoteFileName, out existingItem))
            {
                ts.Information(string.Format("Replacing outdated file [{0}], created on [{1}], size [{2}].",
                    remoteFileName, existingItem.DateCreated, existingItem.Size)
                    + string.Format(" New file modified on [{0}], size [{1}]", document.ModificationDate, document.DocumentSize));
                // The outdated file is deleted by its listed name before the new copy is uploaded.
                this.Connection.DeleteFromFtp(UploadDirectory, existingItem.Name);
            }

            string portalDocumentPath = GetPortalDocumentLocalPath(document);

            // Upload to ftp server
            this.Connection.UploadToFtp(UploadDirectory, remoteFileName, null,
                portalDocumentPath);

            return true;
        }

        public override void OnUploadComplete()
        {
            base.OnUploadComplete();

            // Listed files named by no Write in this run are deleted; names excluded by the
            // listing filter are never candidates.
            if (DeleteNotExportedDocuments)
            {
                foreach (var existingDocumentsKvp in existingDocuments)
                {
                    if (!uploadedDocuments.Contains(existingDocumentsKvp.Key))
                    {
                        Connection.DeleteFromFtp(UploadDirectory, existingDocumentsKvp.Value.Name);
                    }
                }
            }
        }
    }
}
