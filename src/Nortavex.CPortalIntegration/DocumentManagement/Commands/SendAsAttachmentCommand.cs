/*
 * Creates the email on the server and shows it in the portal. The operations-only constructor sets
 * the key, caption, picture, tooltip and ViewData enablement. The model constructor chains to it
 * and stores the client, portal and document that Execute needs.
 */
using OblaTec.BW2Browser;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    /// <summary>
    /// The server creates an email with the document attached, and the new email is opened for the
    /// user to finish.
    /// </summary>
    public class SendAsAttachmentCommand : BaseCommand
    {
        private readonly OpenApiClient client;
        private readonly Portal portal;
        private readonly DocumentModel documentModel;

        public SendAsAttachmentCommand(DocumentOperations documentOperations)
        {
            Key = "SendToEmailRecipient";
            CaptionKey = "SendToEmailRecipient";
            PictureKey = "clbdocumentmailsend";
            Tooltip = "SendToEmailRecipient";
            Enabled = documentOperations.HasFlag(DocumentOperations.ViewData);
            Level = 2;
        }

        public SendAsAttachmentCommand(OpenApiClient client, Portal portal, DocumentModel documentModel)
            : this(documentModel.Operations)
        {
            this.client = client;
            this.portal = portal;
            this.documentModel = documentModel;
        }

        /// <summary>
        /// ConfigureAwait(true) resumes on the calling context before the new email item is opened
        /// with OpenItem and Show.
        /// </summary>
        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // The document id is narrowed to int for the request. The returned email id is
            // converted to a string to open the item.
            var emailId = await client.ApiV1PrimeDocumentCreateEmailWithDocumentAsync(new CreateEmailWithDocumentCommand() { DocumentId = (int)documentModel.Id }, executionParameters.CancellationToken).ConfigureAwait(true);
            portal.OpenItem(emailId.ToString()).Show();
        }
    }
}
