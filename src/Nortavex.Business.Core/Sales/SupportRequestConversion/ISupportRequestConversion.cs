/*
 * Declares conversion of selected items of a sales document into a support request, returning the
 * new item's ItemUniqueId.
 */
using Nortavex.ObjectModel;
using System.Collections.Generic;

namespace Nortavex.Business.Sales.SupportRequestConversion
{
    public interface ISupportRequestConversion
    {
        ItemUniqueId ConvertDocument(
            long salesDocumentId,
            List<long> salesDocumentItemIds,
            SupportRequestConversionParameters parameters);
    }
}
