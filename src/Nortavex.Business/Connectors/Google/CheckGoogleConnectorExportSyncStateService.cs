/*
 * Supplies the connector name "Google" and error code 1056 to the shared export sync state check
 * implemented in its base class.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.Business.Job.Monitor;

namespace Nortavex.Business.Connectors.Google
{
    public class CheckGoogleConnectorExportSyncStateService : CheckConnectorExportSyncStatesServiceBase
    {
        public CheckGoogleConnectorExportSyncStateService(Portal portal)
            : base(portal)
        {
        }

        protected override string GetConnectorName() => "Google";

        protected override int GetErrorCode() => 1056;
    }
}
