/*
 * Base for in-memory portal items: it keeps the raw row for subclasses and copies the row's Id and
 * Boid at construction.
 */
using System.Diagnostics;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Contains the data of a single portal item
    /// In-memory based
    /// </summary>
    public abstract class PortalItem
    {
        protected static readonly TraceSource Trace = new TraceSource("Connectivity.Export");
        protected readonly PortalRawDataBase RawData;

        protected PortalItem(PortalRawDataBase rawDataBase)
        {
            this.RawData = rawDataBase;
            this.Id = rawDataBase.Id;
            this.Boid = rawDataBase.Boid;
        }

        public long Id { get; protected set; }
        public long Boid { get; protected set; }

        /// <summary>
        /// Resolves the current portal instance on each access instead of storing it.
        /// </summary>
        protected OblaTec.BW2Browser.Portal Portal => OblaTec.BW2Browser.Portal.CurrentInstance;
    }
}
