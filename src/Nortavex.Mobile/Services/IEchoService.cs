/*
 * Declares two wrapped web operations: one that takes and returns a string, and a parameterless
 * notification call.
 */
using System.ServiceModel;
using System.ServiceModel.Web;

namespace Nortavex.Mobile.Services
{
	/// <summary>
	/// Echo Service description.
	/// </summary>
	[ServiceContract(Namespace="")]
	public interface IEchoService
	{
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
		string Echo(string str);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
		void SendNotification();
	}
}
