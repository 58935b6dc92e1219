/*
 * Per-item sync record that ties a user's item (id, boid, guid, version) to its bookkeeping: last
 * sync date, failed attempts and deletion flags.
 */
using System;
using System.Diagnostics;
using static Nortavex.Business.Constants;
using Nortavex.Connector.Portal.Models;

namespace Nortavex.Connector.Portal.Models
{
    public class ItemSyncStateBase
    {
        protected static readonly TraceSource Trace = new TraceSource("Connectivity.Mapping");

        public long Id { get; set; }
        
        public DateTime LastSyncDate{ get; set; }

        /// <summary>
        /// Stored as a byte, so the count can range from 0 to 255.
        /// </summary>
        public byte FailedSyncAttempts { get; set; }

        public long UserId { get; set; }
        
        public long ItemId { get; set; }
        
        public long ItemBoid { get; set; }

        public string ItemGuid { get; set; }

        public int ItemVersion { get; set; }

        /// <summary>
        /// Stored flag; the computed permanent-deletion check below looks only at ItemId and
        /// ItemGuid, not at this value.
        /// </summary>
        public bool PrimeDeleted { get; set; }

        /// <summary>
        /// Determines item was permanently deleted in user application.
        /// </summary>
        public bool PrimePermanentlyDeleted => ItemId != 0 && string.IsNullOrEmpty(ItemGuid);

        public ActivitySource ActivitySource { get; set; }
    }
}
