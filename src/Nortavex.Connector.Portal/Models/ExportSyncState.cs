/*
 * Export checkpoint that adds item versions to the base date pair: the previous version is fixed
 * at construction, and the caller sets the next version before saving.
 */
using System;

namespace Nortavex.Connector.Portal.Models
{
    public class ExportSyncState : SyncState
    {
        public ExportSyncState(long settingsId, DateTime previousDate, long previousItemVersion)
            : base(settingsId, previousDate)
        {
            PreviousItemVersion = previousItemVersion;
        }

        public long PreviousItemVersion { get; private set; }

        public long NextItemVersion { get; set; }
    }
}
