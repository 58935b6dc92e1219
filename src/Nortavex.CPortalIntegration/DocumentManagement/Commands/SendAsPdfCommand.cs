/*
 * Has the server convert the document to PDF, attach it to a new email and return that email's id,
 * which is then shown in the portal. The constructors chain in the same way as the attachment
 * command's, with ViewData deciding whether the command is enabled.
 */
using OblaTec.BW2Browser;
using System;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    /// <summary>
    /// Works like the attachment command, except that the server first converts the document to
    /// PDF.
    /// </summary>
    public class SendAsPdfCommand : BaseCommand
    {
        private readonly OpenApiClient client;
        private readonly Portal portal;
        private readonly DocumentModel documentModel;

        public SendAsPdfCommand(DocumentOperations documentOperations)
        {
            Key = "SendAsPdf";
            CaptionKey = "DocumentSendAsPdf";
            PictureKey = "syspdf";
            Tooltip = "DocumentSendAsPdf";
            Enabled = documentOperations.HasFlag(DocumentOperations.ViewData);
            Level = 2;
        }

        public SendAsPdfCommand(OpenApiClient client, Portal portal, DocumentModel documentModel)
            : this(documentModel.Operations)
        {
            this.client = client;
            this.portal = portal;
            this.documentModel = documentModel;
        }

        /// <summary>
        /// The document id is narrowed to int. The await resumes on the calling context before
        /// OpenItem shows the returned email.
        /// </summary>
        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            var emailId = await client.ApiV1PrimeDocumentCreateEmailWithPdfAsync(new CreateEmailWithPdfCommand { DocumentId = (int)documentModel.Id }, executionParameters.CancellationToken).ConfigureAwait(true);
            portal.OpenItem(emailId.ToString()).Show();
        }
    }
}
