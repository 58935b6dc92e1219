using Nortavex.Mobile.Entities;
using Nortavex.WS.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;
using System.IO;

namespace Nortavex.Mobile.Services
{
    /// <summary>
    /// Diverse service methods
    /// </summary>
    [ServiceContract(Namespace = "")]
    public interface IMiscService
    {
        /// <summary>
        /// Download embedded file from the Word, Excel, PowerPoint document.
        /// Used for Nortavex native documents in Email attachments
        /// </summary>
        /// <param name="name">Embedded file name (complete path)</param>
        /// <param name="itemid">Embedded file ITEMID</param>
        /// <returns>File stream. Shoudl be read as a raw image</returns>
        [OperationContract]
        [WebGet(UriTemplate = "DownloadEmbedded/{itemid}/{name}")]
        Stream DownloadEmbedded(string name, string itemid);

        /// <summary>
        /// Web user interface configuration info for the current mobile usre
        /// </summary>
        [OperationContract]
        [WebGet(UriTemplate = "GetPortalConfiguration")]
        PortalConfigurationInfo GetPortalConfiguration();
    }
}
