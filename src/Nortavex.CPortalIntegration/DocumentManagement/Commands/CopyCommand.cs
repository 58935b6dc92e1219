/*
 * Copies a document on the server together with its relations and tags, then opens the form of the
 * new copy. Only ViewData is needed to enable it.
 */
using System;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class CopyCommand : BaseCommand
    {
        private readonly DocumentModel document;
        private readonly OpenApiClient client;

        public CopyCommand(DocumentOperations documentOperations)
        {
            Key = "CopyDocument";
            CaptionKey = "CopyDocument";
            PictureKey = "gencopy";
            Enabled = documentOperations.HasFlag(DocumentOperations.ViewData);
            Level = 2;
        }

        /// <summary>
        /// Execute relies on the client and document set here; the operations-only constructor only
        /// sets up the menu entry.
        /// </summary>
        public CopyCommand(OpenApiClient client, DocumentModel document) : this(document.Operations)
        {
            this.client = client;
            this.document = document;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // The returned id is that of the copy, and ConfigureAwait(true) resumes on the
            // captured context, where its form is then shown.
            var id = await this.client.ApiV1PrimeDocumentCopyDocumentAsync(new CopyDocumentCommand{DocumentId = (int)document.Id, CopyRelations = true, CopyTags = true}, executionParameters.CancellationToken).ConfigureAwait(true);
            ContainerFactory.GetItem<OblaTec.BW2Browser.IControlDataProviderFactory>().GetControlDataProvider(DocumentModel.BusinessObjectGuid, id).ShowForm(false);
        }
    }
}
