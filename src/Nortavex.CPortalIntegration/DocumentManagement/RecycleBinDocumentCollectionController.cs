/*
 * Serves the recycle bin view of documents. Filters are translated exactly as in the base
 * controller. Rows come from the deleted-document load, and row actions come from a fixed deleted
 * item instead of the clicked row.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.BusinessObjects.ObjectActions;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.CPortalIntegration.DocumentManagement
{
    public class RecycleBinDocumentCollectionController : DocumentCollectionController
    {
        public RecycleBinDocumentCollectionController(Portal portal) : base(portal)
        {
        }

        public override Table GetTable(IReadOnlyList<SimpleSQLFilter> filters, int topCount, string searchText)
        {
            var sqlFilters = GetFilter(filters);

            // Uses the same blocking wait as the base class, with LoadDeleted in place of Load.
            return this.collectionModel
                .LoadDeleted(sqlFilters, topCount, searchText)
                .ConfigureAwait(false)
                .GetAwaiter()
                .GetResult();
        }

        public override IReadOnlyList<ActionInfo> GetObjectActions(Dictionary<string, object> itemRowValues, ObjectActionsRequestContext objectActionsRequestContext)
        {
            // itemRowValues is ignored, so every row gets the actions of a deleted item that
            // allows only Dereference and Restore.
            return this.collectionModel
                .GetActionInfos(new DocumentCollectionModeltem { IsDeleted = true, Operations = DocumentOperations.Dereference | DocumentOperations.Restore}, objectActionsRequestContext);
        }
    }
}
