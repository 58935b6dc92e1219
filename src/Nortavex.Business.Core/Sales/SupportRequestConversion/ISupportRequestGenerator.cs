/*
 * Creates a support request from selected sales document items and returns its ItemUniqueId.
 */
using Nortavex.ObjectModel;
using System.Collections.Generic;

namespace Nortavex.Business.Sales.SupportRequestConversion
{
    public interface ISupportRequestGenerator
    {
        ItemUniqueId CreateSupportRequest(long salesDocumentId, List<long> salesDocumentItemIds);
    }
}
