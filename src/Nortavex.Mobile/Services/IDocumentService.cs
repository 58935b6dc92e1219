/*
 * Declares document web operations. These cover attachment lists, streamed downloads of documents
 * and item reports, raw uploads, attaching copies, deleting attachments and documents, and
 * favorites. They also serve paged and filtered document lists and details.
 */
using System;
using System.ServiceModel.Web;
using System.ServiceModel;
using System.Xml.Serialization;
using System.ServiceModel.Channels;
using Nortavex.Mobile.Entities;
using System.IO;

namespace Nortavex.Mobile.Services
{
	/// <summary>
	/// Document Service description.
	/// </summary>
	[ServiceContract(Namespace="")]
	public interface IDocumentService
	{
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		TitleList GetAttachmentList(long id);

		/// <summary>
		/// Returning a Stream sends the response body as raw bytes instead of a serialized
		/// contract.
		/// </summary>
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		Stream DownloadDocument(long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		Stream DownloadItemReport(long id, long reportId);

		/// <summary>
		/// The trailing wildcard matches any path under UploadDocument/, and the Stream parameter
		/// takes the raw POST body, so any other input must come from the URI or headers.
		/// </summary>
		[OperationContract]
		[WebInvoke(UriTemplate="UploadDocument/*", Method = "POST")]
		ModificationResult UploadDocument(Stream s);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		ModificationResult AttachDocumentCopy(long ownerId, long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		ModificationResult DeleteAttachment(long ownerId, long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		ModificationResult DeleteDocument(long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		ModificationResult AddToFavorites(long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		ModificationResult RemoveFromFavorites(long id);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		TitleList GetDocumentList(string searchPrefix, int pageSize, int pageBeginPos, long lastPageLoaded);

		/// <summary>
		/// Adds an employee id and a favorites switch to the paging parameters of GetDocumentList.
		/// </summary>
		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		TitleList GetFilteredDocumentList(string searchPrefix, long employeeId, bool favorites, int pageSize, int pageBeginPos, long lastPageLoaded);

		[OperationContract]
		[WebInvoke(BodyStyle = WebMessageBodyStyle.WrappedRequest)]
		DocumentInfo GetDocumentDetails(long id);
	}
}
