/*
 * Turns the license state held by the shared client license checker into a health result. Only a
 * valid license passes; grace period, expiry and every other state each log trace event 1003, with
 * severity rising from warning to error to critical, and fail the check.
 */
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;

namespace Nortavex.Business.Job.Monitor
{
    public class CheckLicenseService : IPortalHealthMonitoringService
    {
        private readonly TraceSource trace = new TraceSource("Portal.Service");
        
        public bool Execute()
        {
            bool result = true;
            switch (ClientLicenseChecker.Instance.LicenseInfo.State)
            {
                case LicenseState.InGracePeriod:
                    trace.TraceEvent(TraceEventType.Warning, 1003, "Portal license is in grace period");
                    result = false;
                    break;
                case LicenseState.InvalidPeriod:
                    trace.TraceEvent(TraceEventType.Error, 1003, "Portal license is expired");
                    result = false;
                    break;
                case LicenseState.Valid:
                    result = true;
                    break;
                // Any enum value not matched above counts as an invalid license and is logged as
                // critical.
                default:
                    trace.TraceEvent(TraceEventType.Critical, 1003, "Portal license is invalid");
                    result = false;
                    break;
            }
            return result;
        }
    }
}
