/*
 * Declares appointment web operations. These cover date-bounded and related paged lists, details,
 * a count of new appointments, create, update and delete, and a template fetched by parent id.
 */
using System.ServiceModel;
using System.ServiceModel.Web;
using Nortavex.Mobile.Entities;

namespace Nortavex.Mobile.Services
{
	/// <summary>
	/// IAppointmentService
	/// </summary>
	[ServiceContract(Namespace="")]
	public interface IAppointmentService
	{
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		AppointmentTitleList GetAppointmentList(string searchPrefix, int pageSize, int pageBeginPos, long beginDate, long endDate, long lastPageLoaded);

		/// <summary>
		/// ActivityStatus is a flags enum, so status can combine Active and Closed; unreadOnly,
		/// ownerId and employeeId narrow the paged list further.
		/// </summary>
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		AppointmentTitleList GetRelatedAppointmentList(string searchPrefix, long ownerId, long employeeId, bool unreadOnly, ActivityStatus status, int pageSize, int pageBeginPos, long lastPageLoaded);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		Appointment GetAppointmentDetails(long id);

		/// <summary>
		/// WrappedResponse wraps only the returned count, since the call takes no parameters.
		/// </summary>
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedResponse)]
		int GetNewAppointmentCount();

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
		ModificationResult UpdateAppointment(Appointment item);

		/// <summary>
		/// Bare means the Appointment forms the entire request body.
		/// </summary>
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
		ModificationResult CreateAppointment(Appointment item);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		ModificationResult DeleteAppointment(long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		Appointment GetAppointmentTemplate(long parentId);
	}
}
