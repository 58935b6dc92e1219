/*
 * Turns a sequence of documents to dun into a sequence of DocumentsToDunGroup.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Finance.Dunning
{
    public interface IDunningGrouping
    {
        IEnumerable<DocumentsToDunGroup> GroupDocumentsToDun(IEnumerable<DocumentToDun> documentsToDun);
    }
}
