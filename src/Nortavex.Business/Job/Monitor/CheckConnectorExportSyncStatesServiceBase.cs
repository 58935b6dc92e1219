/*
 * Health check that runs a connector-specific SQL template and fails when the template returns any
 * rows, each row being read as a user with an outdated sync state. Subclasses supply the connector
 * name, which picks the template, and the event id used when tracing the error.
 */
using System.Diagnostics;
using System.Collections;
using OblaTec.BW2Browser;

namespace Nortavex.Business.Job.Monitor
{
    public abstract class CheckConnectorExportSyncStatesServiceBase : IPortalHealthMonitoringService
    {
        private readonly Portal portal;
        private readonly TraceSource trace = new TraceSource("Portal.Service");
        protected abstract string GetConnectorName();
        private string ConnectorName => GetConnectorName();

        protected abstract int GetErrorCode();
        private int ErrorCode => GetErrorCode();

        public CheckConnectorExportSyncStatesServiceBase(Portal portal)
        {
            this.portal = portal;
        }

        public bool Execute()
        {
            // The doubled braces are escapes. For the connector name "Exchange", the placeholder
            // passed to ReplaceSQL is
            // [{SQLTemplate.HealthMonitoring.ExchangeConnector.ExportSyncState}].
            var sql = portal.Application.StartItem.ReplaceSQL($"[{{SQLTemplate.HealthMonitoring.{ConnectorName}Connector.ExportSyncState}}]", true, null, false);

            var tb = portal.GetTableNoCacheUpdate(sql);
            if (tb.RowCount > 0)
            {
                // Only the first row is described in detail; the other rows appear only in the
                // RowCount total.
                string username = tb.GetValueAsString(0, "Username");
                long syncStateItemVersion = tb.GetValueAsInt64(0, "ItemVersion");
                long portalItemVersion = tb.GetValueAsInt64(0, "PortalItemVersion");
                var syncedDateTime = tb.GetValueAsDateTime(0, "Date");

                // The mutation gap is the portal version minus the sync state version, e.g. 120 -
                // 100 gives "20 mutations back".
                var message = $"{tb.RowCount} active {ConnectorName} Connector users have outdated Prime sync state."
                    + $"  First user [{username}], sync state [{syncStateItemVersion}], portal version [{portalItemVersion}] "
                    + $"({portalItemVersion - syncStateItemVersion} mutations back), sync state date [{syncedDateTime.ToString("yyyy-MM-dd HH:mm:ss")}]";
                trace.TraceEvent(TraceEventType.Error, ErrorCode, message);
                return false;
            }
            return true;
        }
    }
}
