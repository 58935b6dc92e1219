/*
 * Chooses a document-management data provider from a business object GUID. It compares GUIDs
 * against the document constants, ignoring case under invariant culture. Both getters first check
 * that the connection taken from the container is configured. They return null when it is not, or
 * when the GUID matches no handled object. The table getter serves the document collection,
 * checked-out and recycle-bin lists, while the single-item getter serves one document by id.
 */
using System;
using static Nortavex.Business.Constants;
using Nortavex.BW2Client.Extensions;
using Nortavex.CPortalIntegration.DocumentManagement;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Transport;

namespace Nortavex.CPortalIntegration
{
	public class ControlDataProviderFactory : IControlDataProviderFactory
	{
		private readonly Portal _portal;

		private readonly ICPortalConnection _connection;

		public ControlDataProviderFactory(Portal portal, CPortalConnectionSettings settings)
		{
			_portal = portal;

			// The connection is resolved once here, from the container, and then checked on every
			// getter call.
			_connection = ContainerFactory.GetItem<ICPortalConnection>();
		}

		public IControlTableDataProvider GetControlTableDataProvider(string businessObjectGuid, string controlName)
		{
			if (!_connection.IsConfigured)
			{
				return null;
			}

			// The checks run in order and the first match wins. A single-Document GUID falls
			// through to null because only GetControlDataProvider handles it.
			if (IsDocuments(businessObjectGuid))
            {
				return new DocumentCollectionController(_portal);
            }
			
			if (IsCheckedOutDocuments(businessObjectGuid))
            {
				return new CheckedOutDocumentCollectionController(_portal);
            }
			
			if (IsRecycleBinDocuments(businessObjectGuid))
            {
				return new RecycleBinDocumentCollectionController(_portal);
            }
			
			return null;
		}

		public IControlDataProvider GetControlDataProvider(string businessObjectGuid, long id)
		{
			if (!_connection.IsConfigured)
			{
				return null;
			}

			if (!IsDocument(businessObjectGuid))
			{
				return null;
			}

			// The id is passed straight to the controller, which is created fresh on each call.
			return new DocumentController(_portal, id);
		}

		private static bool IsDocument(string businessObjectGuid)
        {
			return IsGuidsEqual(businessObjectGuid, Business.Constants.DocumentManagement.Objects.Document.Guid);
        }
		
		private static bool IsDocuments(string businessObjectGuid)
        {
			return IsGuidsEqual(businessObjectGuid, Business.Constants.DocumentManagement.Objects.Documents.Guid);
        }
		
		private static bool IsCheckedOutDocuments(string businessObjectGuid)
        {
			return IsGuidsEqual(businessObjectGuid, Business.Constants.DocumentManagement.Objects.CheckedOutDocuments.Guid);
        }
		
		private static bool IsRecycleBinDocuments(string businessObjectGuid)
        {
			return IsGuidsEqual(businessObjectGuid, Business.Constants.DocumentManagement.Objects.DeletedDocuments.Guid);
        }
		
		private static bool IsGuidsEqual(string businessObjectGuid, string objectGuid)
        {
			// Matching ignores case, so "AbC" equals "abc". Two null strings compare equal, while
			// null against a non-null constant does not.
			return string.Equals(businessObjectGuid, objectGuid, StringComparison.InvariantCultureIgnoreCase);
		}
    }
}
