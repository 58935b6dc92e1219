/*
 * Declares the web-facing email operations a mobile client calls. It covers listing mail by
 * folder, by team or for a related owner; reading, creating, updating, deleting and flagging
 * messages; and fetching prefilled drafts, accounts, signatures and salutations. It also provides
 * activity counters and the handling of calendar invitations. Every operation uses WebInvoke, so
 * each is reached as an HTTP POST, and each BodyStyle decides whether parameters and results
 * travel inside a wrapper element or bare.
 */
using Nortavex.Mobile.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Nortavex.Mobile.Services
{
    /// <summary>
    /// Email Service operations
    /// </summary>
    [ServiceContract(Namespace = "")]
    public interface IEmailService
    {
        /// <summary>
        /// Parameters arrive wrapped by name in the request body, so renaming a parameter changes
        /// what clients must send, while the result comes back unwrapped.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ActivityTitleList GetEmailList(string folder, bool unreadOnly, string searchPrefix, int pageSize, int pageBeginPos, long beginDate, long endDate, long lastPageLoaded);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ActivityTitleList GetRelatedEmailList(string searchPrefix, long ownerId, long employeeId, bool unreadOnly, ActivityStatus status, int pageSize, int pageBeginPos, long lastPageLoaded);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ActivityTitleList GetTeamEmailList(string folder, long teamId, bool unreadOnly, string searchPrefix, int pageSize, int pageBeginPos, long beginDate, long endDate, long lastPageLoaded);

        /// <summary>
        /// The known-type attribute lets a CalendarEmail be serialized where Email is the declared
        /// return type, so calendar invitations can come back from this same call.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        [ServiceKnownType(typeof(CalendarEmail))]
        Email GetEmailDetails(long id);

        /// <summary>
        /// Wrapped applies to both directions: the folder name is read from a wrapper element, and
        /// the count is returned inside one rather than as a bare number.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
        [OperationContract]
        long GetNewMessageCount(string folder);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ModificationResult UpdateEmail(Email item, bool send);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ModificationResult CreateEmail(Email item, bool send, EmailType type, long relatedId);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        Email GetNewEmailDetails(EmailType type, long relatedId);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        Email GetEmailTemplate(long parentId);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        Email GetSendDocumentEmailDetails(long documentId);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        Email GetSendReportEmailDetails(long id, long reportId);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ModificationResult DeleteEmail(long id);

        /// <summary>
        /// Bare suits this operation because it takes no parameters, and the accounts object forms
        /// the whole response body.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
        [OperationContract]
        EmailAccounts GetEmailAccounts();

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ModificationResult MarkEmailAsSpam(long id, bool isSpam);

        /// <summary>
        /// As with GetNewMessageCount, the returned string is wrapped rather than sent as raw text.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
        [OperationContract]
        string GetEmailSignature(string signatureType, string emailAccount);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        SalutationInfo GetEmailSalutation(long addressId, long contactId);

        /// <summary>
        /// Takes no input and sends the counts object bare, unlike GetRelatedActivityCounts, which
        /// wraps its owner id.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
        [OperationContract]
        ActivityCounts GetNewActivityCounts();

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ActivityCounts GetRelatedActivityCounts(long ownerId);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        TeamActivitiesCountList GetNewTeamActivityCounts(string folder);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        CalendarEmail ProcessCalendarMail(long id, CalendarEmailParticipcationStatus partstat, CalendarEmailReplyType reply);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ModificationResult RemoveCalendarEvent(long id);
    }
}
