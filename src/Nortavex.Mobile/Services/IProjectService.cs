/*
 * Declares paged, searchable listing of projects and of tasks within one project, both returning a
 * TitleList and wrapping arguments by name. GetProjectTaskList adds the project id after the
 * paging arguments.
 */
using Nortavex.Mobile.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Nortavex.Mobile.Services
{
    /// <summary>
    /// Project service operations
    /// </summary>
    [ServiceContract(Namespace = "")]
    public interface IProjectService
    {
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        TitleList GetProjectList(string searchPrefix, int pageSize, int pageBeginPos, long lastPageLoaded);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        TitleList GetProjectTaskList(string searchPrefix, int pageSize, int pageBeginPos, long lastPageLoaded, long projectId);
    }
}
