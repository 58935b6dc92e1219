/*
 * Loads SupportRequestSourceDocumentData for one sales document, limited to the given item ids.
 */
namespace Nortavex.Business.Sales.SupportRequestConversion
{
    using System.Collections.Generic;

    public interface ISupportRequestSourceDocumentLoader
    {
        SupportRequestSourceDocumentData Load(long salesDocumentId, IEnumerable<long> salesDocumentItemIds);
    }
}
