using OblaTec.BW2Browser;
using Nortavex.Connectivity.EShop.PhpepperShop.Connection;

namespace Nortavex.Connectivity.EShop.PhpepperShop.ExportWriters
{
    /// <summary>
    /// Writes download files; they are never cleaned up because other shop content may link to
    /// them.
    /// </summary>
    public class ShopProductDocumentationWriter : ShopDocumentWriter
    {
        public ShopProductDocumentationWriter(OblaTec.BW2Browser.Portal portal, EShopConnectorHelper connection)
            : base(portal, connection, "shop/resources/downloads/")
        {
            //download files might be used in a newsletter file. we can not delete unused download files (yet).
            DeleteNotExportedDocuments = false;
        }
    }
}
