using System;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using static Nortavex.Business.Constants.Activities.Objects;
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Documents
{
    /// <summary>
    /// Provides business policy for attachments relation
    /// </summary>
    public class AttachmentsRelationPolicy : IAttachmentsRelationPolicy
    {
        private readonly Portal portal;

        #region construct

        public AttachmentsRelationPolicy(Portal portal)
        {
            this.portal = portal;
        }

        #endregion

        #region methods

        /// <summary>
        /// Gets the document relations id.
        /// </summary>
        /// <param name="ownerId">The owner id.</param>
        /// <returns>The list of id's of documents relations.</returns>
        public IReadOnlyList<long> GetDocumentRelationsIdByOwnerType(long ownerId)
        {
            // Reads one BOID of the item linked to the document; no link gives a null that
            // converts to 0.
            var relatedItemBoId = Convert.ToInt64(portal.GetSQLValue($@"
SELECT Item_BOID
FROM tbw2Items
JOIN terpDocumentsLinks ON DocumentLink_Item_ID = Item_ID
WHERE DocumentLink_Document_ID = {ownerId}
"));

            // Only links to e-mails produce relations; every other owner type returns an empty
            // list.
            if (relatedItemBoId == Constants.Activities.Objects.Email.Id)
            {
                return new EmailAttachmentsRelationPolicy(portal)
                    .GetRelation(ownerId);
            }

            return Array.Empty<long>();
        }

        #endregion
    }
}
