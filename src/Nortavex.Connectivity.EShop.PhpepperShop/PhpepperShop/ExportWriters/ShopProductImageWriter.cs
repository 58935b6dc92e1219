using System.Diagnostics.CodeAnalysis;
using OblaTec.BW2Browser;
using Nortavex.Connectivity.EShop.PhpepperShop.Connection;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters
{
    /// <summary>
    /// Writes product images and removes stale uploads and their scaled copies.
    /// </summary>
    public class ShopProductImageWriter : ShopDocumentWriter
    {
        public ShopProductImageWriter(OblaTec.BW2Browser.Portal portal, EShopConnectorHelper connection)
            : base(portal, connection, "shop/resources/product_images_upload/")
        {
            DeleteNotExportedDocuments = true;
        }

        /// <summary>
        /// Order matters: stale files are removed before the shop script rebuilds the images.
        /// </summary>
        public override void OnUploadComplete()
        {
            base.OnUploadComplete();

            CleanUpProductImageDirectory();

            //align image files
            // The php is not almost ready at this point, but it generated and executes without delay.
            // We have to wait for it before proceeding to the next request that assigns the images to the products.
            try
            {
                Connection.ExecuteShopCommandHttpRequest("shop_image_clean.php");
            }
            catch (System.Net.WebException webException)
            {
                // Only a timeout is tolerated and logged, because the script keeps running on the
                // server; other web errors propagate.
                if (webException.Status != System.Net.WebExceptionStatus.Timeout)
                {
                    throw;
                }

                ts.Error(webException, "Timeout during postprocessing of images after upload to ftp directory: [" + this.UploadDirectory + "]");
            }
        }

        /// <summary>
        /// Delete images that are scaled versions of another (larger) image file which has not been uploaded.
        /// </summary>
        private void CleanUpProductImageDirectory()
        {
            string uploadDirectory = "shop/ProdukteBilder/";
            var existingFiles = LoadExistingDocuments(Connection, uploadDirectory);

            int deletedFiles = 0;
            foreach (var kvp in existingFiles)
            {
                var remoteFileName = kvp.Key.Replace("_kl", "").Replace("_gr","");
                if (!IsDocumentUploaded(remoteFileName))
                {
                    Connection.DeleteFromFtp(uploadDirectory, kvp.Value.Name);
                    deletedFiles++;
                }
            }

            ts.Information(string.Format("Cleanup directory [{0}]: deleted [{1}] from [{2}]", uploadDirectory, deletedFiles, existingFiles.Count));
        }
    }
}
