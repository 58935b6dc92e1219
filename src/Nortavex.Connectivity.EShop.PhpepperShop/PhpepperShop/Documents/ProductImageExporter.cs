using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using OblaTec.BW2Browser;
using Nortavex.Connectivity.EShop.PhpepperShop;
using Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.EShop.PhpepperShop.Documents
{
    /// <summary>
    /// Exports images under names derived from the product, the main image first.
    /// </summary>
    public class ProductImageExporter : IDocumentExporter
    {
        static readonly TraceSource ts = new TraceSource("Connectivity.EShop");

        //the php script, which resizes uploaded images, omits other file types
        static readonly HashSet<string> SupportedDocumentTypes = new HashSet<string>(new[] { ".png", ".jpg", ".jpeg" });

        protected OblaTec.BW2Browser.Portal Portal { get; private set; }

        public ProductImageExporter(Portal portal)
        {
            Portal = portal;
        }

        public DocumentExportResult Export(ProductDocuments productDocuments, ExportDocumentWriter documentWriter)
        {
            if (!productDocuments.Any())
            {
                return new DocumentExportResult(0, 0);
            }

            // The main image sorts first and gets the base name; the others follow by document id.
            var orderedImages = productDocuments
                .OrderBy(x => x.DocumentLinkRoleId == Business.Constants.DocumentManagement.Dimensions.DocumentLinkRoleProductShopMainImage.Id ? 0 : 1)
                .ThenBy(x => x.DocumentId).ToList();

            //The resizing php procedure differentiates the images sizes by alignment and assignment.
            //Thus it only allows images of the same type to have the same name
            //e.g.: 2 small images with different types (png and jpg) can not be differentiated by their names
            //therefore we are enforcing that the product's main image determines the document type of all other images of that product
            string mainImageType = orderedImages.First().DocumentType;

            int index = 0;
            int uploadedCount = 0;
            foreach (var document in orderedImages)
            {
                // An unsupported type aborts the whole product, not just that image.
                if (!IsDocumentTypeSupported(document.DocumentType))
                {
                    throw new ArgumentException("Product image [" + document.DocumentName + document.DocumentType
                        + "] for product [" + productDocuments.ProductCode + "] has unsupported type.");
                }

                // Compared without case; skipped images do not use up an index, so numbering stays
                // contiguous.
                if (String.Compare(mainImageType, document.DocumentType, true) != 0)
                {
                    ts.Warning("Image [" + document.DocumentName + document.DocumentType + "] for product [" + productDocuments.ProductCode
                        + "] has different type than the main image. Expected type [" + mainImageType + "]. Skipping...");
                    continue;
                }
                var remoteFileName = GetRemoteFileName(productDocuments, document, index);
                index++;
                if (documentWriter.Write(document, remoteFileName))
                {
                    uploadedCount++;
                }
            }

            return new DocumentExportResult(productDocuments.Count(), uploadedCount);
        }
        //strange name. the remote shop admin interface uses the terms productimages, shopdocument. This method is thus for exporting product shop images
        public virtual string GetRemoteFileName(ProductDocuments productDocuments, Document document, int imageIndex)
        {
            string remoteFile = productDocuments.ProductKey.ItemId.ToString();
            if (imageIndex > 0)
            {
                remoteFile += "_" + imageIndex;
            }
            remoteFile += document.DocumentType;
            return remoteFile.ToLower(CultureInfo.InvariantCulture);
        }

        public static bool IsDocumentTypeSupported(string documentType)
        {
            return SupportedDocumentTypes.Contains(documentType.ToLower(CultureInfo.InvariantCulture));
        }
    }
}
