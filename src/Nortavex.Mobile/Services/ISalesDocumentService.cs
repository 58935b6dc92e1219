/*
 * Declares sales document access: a paged, searchable list narrowed by address id, type filter and
 * status filter, and the details of a single document by id. Both operations wrap request
 * arguments by parameter name.
 */
using Nortavex.Mobile.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Nortavex.Mobile.Services
{
    /// <summary>
    /// Sales Document Service operations
    /// </summary>
    [ServiceContract(Namespace = "")]
    public interface ISalesDocumentService
    {
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        TitleList GetSalesDocumentList(string searchPrefix, int pageSize, int pageBeginPos, long lastPageLoaded, long addressId, SalesDocumentTypeFilter docType, SalesDocumentStatusFilter docStatus);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        SalesDocument GetSalesDocumentDetails(long id);
    }
}
