/*
 * Declares administrative web operations. These unregister a mobile application by device and
 * application code, and register, unregister, query and read flags for APN. They also return bare
 * title lists for activity security and for customer and supplier statuses.
 */
using System.ServiceModel;
using System.ServiceModel.Web;
using Nortavex.Mobile.Entities;

namespace Nortavex.Mobile.Services
{
	/// <summary>
	/// Admin Service description.
	/// </summary>
	[ServiceContract(Namespace="")]
	public interface IAdminService
	{
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		void UnregisterMobileApplication(string deviceId, string applicationCode);

/// <summary>
/// Takes the device token and flag value along with the device and application codes, and returns a
/// long inside a response wrapper.
/// </summary>
[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
		long RegisterForApn(string deviceToken, long flags, string deviceId, string applicationCode);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
		long UnregisterForApn(string deviceId, string applicationCode);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
		bool RegisteredForApn(string deviceId, string applicationCode);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
		long ApnFlags(string deviceId, string applicationCode);

		/// <summary>
		/// Bare with no parameters: the call needs no request body and returns the list unwrapped.
		/// </summary>
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
		TitleList GetActivitySecurityList();

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
		TitleList GetCustomerStatusList();

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
		TitleList GetSupplierStatusList();
	}
}
