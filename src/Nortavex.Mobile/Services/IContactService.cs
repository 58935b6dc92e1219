/*
 * Declares contact web operations: a paged list tied to an address id, details, lock and disable
 * calls, create and update, and marking an attachment as the contact picture.
 */
using System.ServiceModel;
using System.ServiceModel.Web;
using Nortavex.Mobile.Entities;

namespace Nortavex.Mobile.Services
{
	/// <summary>
	/// Contact Service description.
	/// </summary>
	[ServiceContract(Namespace="")]
	public interface IContactService
	{
		/// <summary>
		/// Takes the same paging parameters as the address list, plus an addressId.
		/// </summary>
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		TitleList GetContactList(string searchPrefix, int pageSize, int pageBeginPos, long lastPageLoaded, long addressId);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		Contact GetContactDetails(long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
		bool LockContact(long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Wrapped)]
		ModificationResult DisableContact(long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
		ModificationResult UpdateContact(Contact item);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.Bare)]
		ModificationResult CreateContact(Contact item);

		/// <summary>
		/// Both ids travel as named members of one wrapped request body.
		/// </summary>
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		ModificationResult MarkAsContactPicture(long contactId, long attachmentId);
	}
}
