using OblaTec.BW2Browser;

namespace Nortavex.Business.Job.Monitor
{
    /// <summary>
    /// Monitors Exchange Connector sync state of users.
    /// If one or more users have an outdated Prime sync state, it logs an error.
    /// </summary>
    public class CheckExchangeConnectorExportSyncStateService : CheckConnectorExportSyncStatesServiceBase
    {
        public CheckExchangeConnectorExportSyncStateService(Portal portal) : base(portal) { }

        protected override string GetConnectorName()
        {
            return "Exchange";
        }

        /// <summary>
        /// Trace event id used when Exchange sync states are outdated.
        /// </summary>
        protected override int GetErrorCode() => 1055;
    }
}
