/*
 * Base for writers that take portal documents to a target under a given remote name. Subclasses
 * implement Write and may override Open, Flush, OnUploadComplete and Dispose, which do nothing
 * here. GetPortalDocumentLocalPath gives them a local file they can copy or upload.
 */
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using OblaTec.BusinessSuite.Documents;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Infos;
using Nortavex.Connectivity.EShop.PhpepperShop.Documents;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters
{
    [SuppressMessage("Microsoft.Design", "CA1063:ImplementIDisposableCorrectly", Justification = "Sealed class, so no issue")]
    public abstract class ExportDocumentWriter : System.IDisposable
    {
        protected OblaTec.BW2Browser.Portal Portal { get; private set; }

        public ExportDocumentWriter(OblaTec.BW2Browser.Portal portal)
        {
            Portal = portal;
        }

        public virtual void Open()
        {
        }

        public virtual void Flush()
        {
        }

        /// <summary>
        /// Returns true only when the document was actually transferred; the exporters count these
        /// as uploads.
        /// </summary>
        public abstract bool Write(Document document, string remoteFileName);

        /// <summary>
        /// Opens the document read-only, builds the local copy path from the copy folder and the
        /// display file name, then fetches the copy so a file exists at that path for the caller.
        /// </summary>
        protected string GetPortalDocumentLocalPath(Document document)
        {
            string portalDocumentPath = null;
            DocumentBase portalDocument = null;

            try
            {
                portalDocument = Portal.OpenItem(
                    document.DocumentId,
                    BusinessItem.OpenStyle.OpenReadOnly) as DocumentBase;

                portalDocumentPath = Path.Combine(portalDocument.GetLocalCopyPath(), portalDocument.DisplayFilename);
                portalDocument.GetDocumentCopy();
            }
            finally
            {
                // The item is closed in finally even when fetching the copy throws, and the
                // exception still reaches the caller.
                if (portalDocument != null)
                {
                    portalDocument.Close();
                }
            }

            return portalDocumentPath;
        }

        protected static readonly TraceSource ts = new TraceSource("Connectivity.EShop");
        /// <summary>
        /// Executed after the writer task completes
        /// </summary>
        public virtual void OnUploadComplete()
        {
           
        }

        public virtual void Dispose()
        {
          
        }
    }
}
