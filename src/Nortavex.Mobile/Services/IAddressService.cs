/*
 * Declares the web operations for addresses: paged, prefix-filtered title lists, single list items
 * and details, a lock call, and create and update calls that return a ModificationResult.
 */
using System.ServiceModel.Web;
using System.ServiceModel;
using System.Xml.Serialization;
using System.ServiceModel.Channels;
using Nortavex.Mobile.Entities;

namespace Nortavex.Mobile.Services
{
	/// <summary>
	/// Address Service description.
	/// </summary>
	[ServiceContract(Namespace="")]
	public interface IAddressService
	{
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		TitleList GetAddressList(string searchPrefix, int pageSize, int pageBeginPos, long lastPageLoaded);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		TitleListItem GetAddressListItem(long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		Address GetAddressDetails(long id);

		/// <summary>
		/// Wrapped wraps both request and response, so the boolean comes back inside a wrapper
		/// element, unlike the WrappedRequest reads.
		/// </summary>
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
		bool LockAddress(long id);

		/// <summary>
		/// Bare makes the Address the whole request body rather than a named parameter.
		/// </summary>
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
		ModificationResult UpdateAddress(Address item);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
		ModificationResult CreateAddress(Address item);
	}
}
