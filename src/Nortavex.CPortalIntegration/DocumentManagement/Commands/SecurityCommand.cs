/*
 * Edits a document's security settings through SecurityManageController and sends the result to
 * the server. Execute checks permission, converts the model's security items to the controller's
 * format, and receives the private dimension ID and new items. Unless that ID is 0, it converts
 * the items back and calls UpdateDocumentSecurity.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.Business.CRM.Documents;
using Nortavex.CPortalIntegration.DocumentManagement.Services;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    public class SecurityCommand : BaseCommand
    {
        private readonly OpenApiClient client;
        private readonly Portal portal;
        private readonly DocumentModel documentModel;
        /// <summary>
        /// Enabled needs ChangeSecurityAndDocumentOwner. RibbonHints places the command on the
        /// relations page in the security group.
        /// </summary>
        public SecurityCommand(DocumentOperations documentOperations)
        {
            Key = "SetSecurity";
            CaptionKey = "editsecurity";
            PictureKey = "admsecurity";
            Enabled = documentOperations.HasFlag(DocumentOperations.ChangeSecurityAndDocumentOwner);
            RibbonHints = "page=relations;group=security;groupText=editsecurity";

        }

        public SecurityCommand(DocumentModel documentModel, OpenApiClient client, Portal portal)
            : this(documentModel.Operations)
        {
            this.documentModel = documentModel;
            this.portal = portal;
            this.client = client;
        }

        public override async Task Execute(CommandExecutionParameters executionParameters)
        {
            // Permission is checked against the owner ID read from the Document_Personnel_ID
            // property of the business item, not against a field of the model.
            if (!HasUserSetSecurityPermission(documentModel.BusinessItem.Properties["Document_Personnel_ID"].ValueAsInt64))
            {
                throw new InvalidOperationException("No Operation Permission");
            }

            // Select runs lazily, so the mapping happens when GetSecuritySettings enumerates the
            // items.
            var securityItems = documentModel.SecurityItems.Select(c => new Nortavex.Business.CRM.Documents.ItemSecuritySetting()
            {
                ItemId = c.ItemId,
                TypeId = DocumentDimensionsHelper.GetSecurityItemTypeId(c.Type),
                CanWrite = c.CanWrite,
                CanDelete = c.CanDelete
            });

            var left = new SecurityManageController(documentModel.BusinessItem.Portal).GetSecuritySettings(documentModel.BusinessItem, securityItems);
            // Item1 is the private dimension ID. A value of 0 ends Execute with no server call.
            if (left.Item1 == 0)
            {
                return;
            }

            // ItemId is narrowed to int and TypeId is mapped back to the model's security type.
            List<DocumentSecurityItem> newSettings = left.Item2.Select(item => new DocumentSecurityItem()
            {
                ItemId = (int)item.ItemId,
                Type = DocumentDimensionsHelper.GetSecurityItemType(item.TypeId),
                CanWrite = item.CanWrite,
                CanDelete = item.CanDelete
            }).ToList();

            await client.ApiV1PrimeDocumentUpdateDocumentSecurityAsync(new UpdateDocumentSecurityCommand
            {
                Id = (int)documentModel.Id,
                PrivateDimensionId = (int)left.Item1,
                SecurityItems = newSettings
            }, executionParameters.CancellationToken).ConfigureAwait(false);
        }

        /// <summary>
        /// Returns true for admins and for the user whose ID equals ownerId.
        /// </summary>
        private bool HasUserSetSecurityPermission(long ownerId)
        {
            return portal.User.IsAdmin || ownerId == portal.User.ID;
        }
    }
}
