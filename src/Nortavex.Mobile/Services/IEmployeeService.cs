/*
 * Declares the employee lookups for the mobile client: a searchable, paged employee list, one
 * employee's details, a team list for an employee id, and work calendars over a begin and end
 * range. Each uses WebInvoke with wrapped requests, so arguments are matched by parameter name.
 */
using Nortavex.Mobile.Entities;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Nortavex.Mobile.Services
{
    /// <summary>
    /// Employee Service operations
    /// </summary>
    [ServiceContract(Namespace = "")]
    public interface IEmployeeService
    {
        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        TitleList GetEmployeeList(string searchPrefix, int pageSize, int pageBeginPos, long lastPageLoaded);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        Employee GetEmployeeDetails(long id);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        TitleList GetEmployeeTeamList(long id);

        [WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
        [OperationContract]
        WorkCalendarList GetEmployeeWorkCalendars(long id, long begin, long end);
    }
}
