/*
 * Contract for refreshing grid rows: Init supplies a DataRow loader keyed by a long and an item
 * type GUID, and StartAsync supplies the tracked items and the row callbacks.
 */
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;

namespace Nortavex.BW2Client.Extensions.Grid
{
    public interface IItemAutoupdateController
    {
        void Init(System.Func<long, Task<DataRow>> getDataRowFunc, string itemTypeGuid);

        void StopAsync();

        void StartAsync(IDictionary<object, int?> autoupdateItems, System.Action<DataRow> addOrUpdateDataRow, System.Action<object> deleteDataRow);
    }
}
