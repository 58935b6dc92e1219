/*
 * Declares a lookup of document relation ids for an owner id.
 */
using System.Collections.Generic;

namespace Nortavex.Business.CRM.Documents
{
    public interface IAttachmentsRelationPolicy
    {
        IReadOnlyList<long> GetDocumentRelationsIdByOwnerType(long ownerId);
    }
}
