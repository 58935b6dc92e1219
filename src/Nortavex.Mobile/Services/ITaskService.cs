/*
 * Declares task operations: date-ranged and owner-related paged lists, details, a new-task count,
 * create, update, delete, and a template built from a parent id. Body styles differ per operation
 * and decide the message shape that clients must send.
 */
using Nortavex.Mobile.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Nortavex.Mobile.Services
{
    /// <summary>
    /// Task Service operations
    /// </summary>
    [ServiceContract(Namespace = "")]
    public interface ITaskService
    {
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ActivityTitleList GetTaskList(string searchPrefix, int pageSize, int pageBeginPos, long beginDate, long endDate, long lastPageLoaded);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ActivityTitleList GetRelatedTaskList(string searchPrefix, long ownerId, long employeeId, bool unreadOnly, ActivityStatus status, int pageSize, int pageBeginPos, long lastPageLoaded);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        Task GetTaskDetails(long id);

        /// <summary>
        /// WrappedResponse leaves the empty request bare but returns the count inside a wrapper
        /// element.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedResponse)]
        [OperationContract]
        int GetNewTaskCount();

        /// <summary>
        /// Bare sends the Task itself as the request body. This works only because there is a
        /// single parameter, so adding another would require a wrapped style.
        /// </summary>
        [WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
        [OperationContract]
        ModificationResult UpdateTask(Task item);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
        [OperationContract]
        ModificationResult CreateTask(Task item);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        ModificationResult DeleteTask(long id);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        Task GetTaskTemplate(long parentId);
    }
}
