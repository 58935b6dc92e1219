
/*
 * Holds the per-document state that DocumentCollectionModel gathers from a table row and the
 * allowed operations, for the command factory to choose actions.
 */
namespace Nortavex.CPortalIntegration.DocumentManagement
{
    public class DocumentCollectionModeltem
    {
        public DocumentOperations Operations { get; set; }

        public bool IsArchive { get; set; }
        public bool IsDeleted { get; set; }

        public long CheckedOutUserId { get; set; }
        public long OwnerUserId { get; set; }

        public bool IsPublishedForWebUsers { get; set; }

        public SerialLetterStatus SerialLetterStatus { get; set; }

        public bool IsAttachment { get; set; }

        public string Type { get; set; }
    }
}
