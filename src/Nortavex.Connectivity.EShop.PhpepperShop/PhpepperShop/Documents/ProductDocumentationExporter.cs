/*
 * Sends a product's downloadable documents through a document writer and builds the matching CSV
 * rows for the shop's download list. Export and ExportDocumentList both get each remote name from
 * GetRemoteFileName, so an uploaded file and the row that points to it carry the same name. A
 * subclass that overrides GetRemoteFileName or GetDownloadGroup changes both paths at once.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Globalization;
using System.Linq;
using OblaTec.BW2Browser;
using Nortavex.Connectivity.EShop.PhpepperShop;
using Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Documents
{
    public class ProductDocumentationExporter : IDocumentExporter
    {
        protected OblaTec.BW2Browser.Portal Portal { get; private set; }

        public ProductDocumentationExporter(OblaTec.BW2Browser.Portal portal)
        {
            Portal = portal;
        }

        public DocumentExportResult Export(ProductDocuments productDocuments, ExportDocumentWriter documentWriter)
        {
            // An empty set returns zero counts without calling the writer at all.
            if (!productDocuments.Any())
            {
                return new DocumentExportResult(0, 0);
            }

            var uploadedCount = 0;
            foreach (var document in productDocuments)
            {
                var remoteFileName = GetRemoteFileName(productDocuments, document);
                if (documentWriter.Write(document, remoteFileName))
                {
                    uploadedCount++;
                }
            }

            // The first count is every document passed in; the second only those for which the
            // writer returned true, so a file skipped as current adds to the first but not the
            // second.
            return new DocumentExportResult(productDocuments.Count(), uploadedCount);
        }

        public virtual void ExportDocumentList(ProductDocuments productDocuments, ExportWriter writer)
        {
            foreach (var document in productDocuments)
            {
                var data = new ShopData();

                data["Artikel-Nr"] = productDocuments.ProductCode;
                data["Label"] = document.DocumentName + document.DocumentType;
                //Description of the download file. Both names must be identical to the name of the downloadfile.!!! (see below)
                data["Gruppe"] = GetDownloadGroup(productDocuments, document);
                data["Datei"] = GetRemoteFileName(productDocuments, document);

                writer.Write(data);
            }
        }

        protected virtual string GetDownloadGroup(ProductDocuments productDocuments, Document document)
        {
            return String.Empty;
        }

        protected virtual string GetRemoteFileName(ProductDocuments productDocuments, Document document)
        {
            // The name is the document id followed by its extension, lower-cased with the
            // invariant culture; e.g. id 4711 with type ".PDF" gives "4711.pdf".
            return (document.DocumentId.ToString() + document.DocumentType).ToLower(CultureInfo.InvariantCulture);
        }
    }
}
