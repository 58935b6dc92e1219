/*
 * Declares telephone call operations that mirror the task contract: paged lists by date range or
 * related owner, details, a new-call count, create, update, delete, and a template from a parent
 * id. It also offers phone numbers for an object id. Request and response shapes follow each
 * operation's BodyStyle.
 */
using Nortavex.Mobile.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Nortavex.Mobile.Services
{
    /// <summary>
    /// Telephone All Service operations
    /// </summary>
    [ServiceContract(Namespace = "")]
    public interface ITelephoneCallService
    {
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ActivityTitleList GetTelephoneCallList(string searchPrefix, int pageSize, int pageBeginPos, long beginDate, long endDate, long lastPageLoaded);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ActivityTitleList GetRelatedTelephoneCallList(string searchPrefix, long ownerId, long employeeId, bool unreadOnly, ActivityStatus status, int pageSize, int pageBeginPos, long lastPageLoaded);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        TelephoneCall GetTelephoneCallDetails(long id);

        /// <summary>
        /// Returns the count wrapped while the empty request stays bare, as GetNewTaskCount does.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedResponse)]
        [OperationContract]
        int GetNewTelephoneCallCount();
        
        /// <summary>
        /// The call object is the entire request body, so this operation must keep exactly one
        /// parameter while it stays Bare.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
        [OperationContract]
        ModificationResult UpdateTelephoneCall(TelephoneCall item);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
        [OperationContract]
        ModificationResult CreateTelephoneCall(TelephoneCall item);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ModificationResult DeleteTelephoneCall(long id);

        /// <summary>
        /// Numbers come back as a TitleList, the same list type used for employee and project
        /// listings.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        TitleList GetObjectPhoneNumbers(long id);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        TelephoneCall GetTelephoneCallTemplate(long parentId);
    }
}
