/*
 * Immutable pair of counts returned by the document exporters: documents handed in, and documents
 * whose writer reported an actual transfer, so skipped up-to-date files count only in the first.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop.Documents
{
    public class DocumentExportResult
    {
        /// <summary>
        /// Total documents found
        /// </summary>
        public int DocumentCount { get; private set; }
        /// <summary>
        /// Upload documents queued
        /// </summary>
        public int UploadedDocumentCount { get; private set; }

        public DocumentExportResult(int documentCount, int uploadedDocumentCount)
        {
            DocumentCount = documentCount;
            UploadedDocumentCount = uploadedDocumentCount;
        }
    }
}
