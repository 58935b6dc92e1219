/*
 * Creates a web access link for a document and opens an email carrying it. Execute fills a new
 * link item with the document id and display file name and lets the user edit it in a dialog. It
 * then sends the values to the server and reopens the link item by the returned id to build the
 * email. That item is closed in a finally block.
 */
using OblaTec.BusinessSuite.Documents;
using System;
using System.Threading.Tasks;
using Nortavex.Business;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class SendAsvNextLinkCommand : BaseCommand
    {
        private readonly DocumentModel document;
        private readonly OpenApiClient client;

        public SendAsvNextLinkCommand(DocumentOperations operations)
        {
            Key = "SendAsvNextLink";
            CaptionKey = "CreateDocumentvNextLinkEmail";
            PictureKey = "clbdocumentsweblink";
            Level = 2;
            Enabled = operations.HasFlag(DocumentOperations.View);
        }

        public SendAsvNextLinkCommand(OpenApiClient client, DocumentModel document) : this(document.Operations)
        {
            this.client = client;
            this.document = document;
        }

        /// <summary>
        /// Execute the Command
        /// </summary>
        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            var documentWebAccessLink = document.BusinessItem.Portal.CreateTypedItem<DocumentWebAccessLink>(Constants.DocumentManagement.Objects.DocumentWebLink.Guid, false);
            documentWebAccessLink.DocumentId = document.Id;
            documentWebAccessLink.LinkText = document.DisplayFilename;
            // Only an OK dialog result continues; any other result sends nothing to the server.
            if (documentWebAccessLink.ShowDialog() == OblaTec.BW2Browser.BusinessObjects.BusinessItem.BW2DialogResult.OK)
            {
                // The expiration date, when set, is converted to UTC before sending; a null date
                // stays null.
                var response = await client.ApiV1DwaCreateWebLinkAsync(new CreateWebLinkCommand
                {
                    DocumentId = (int)document.Id,
                    Text = documentWebAccessLink.LinkText,
                    Password = documentWebAccessLink.Password,
                    ExpirationDate = documentWebAccessLink.ExpirationDate?.ToUniversalTime(),

                }, executionParameters.CancellationToken);
                // The link item is reopened by the id the server returns, so the email is built
                // from that item rather than the one created for the dialog.
                documentWebAccessLink = document.BusinessItem.Portal.OpenTypedItem<DocumentWebAccessLink>(response.DocumentWebAccessId, Constants.DocumentManagement.Objects.DocumentWebLink.Id, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal);
                try
                {
                    documentWebAccessLink.CreatevNextLinkEmail(response.Link, documentWebAccessLink.LinkText).Show();
                }
                finally
                {
                    // Runs even when building or showing the email throws, so the reopened item is
                    // not left open.
                    OblaTec.BW2Browser.BusinessObjects.BusinessItem.CloseItemIfOpen(documentWebAccessLink);

                }
            }
        }
    }
}
