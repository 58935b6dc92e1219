/*
 * Health check that hands all of its work to the container-resolved email sending service, passing
 * it this check's trace source and returning that service's validation result as the outcome.
 */
using System.Diagnostics;
using Nortavex.Business.CRM.Email;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.JobEngine;
using Nortavex.BW2Client;

namespace Nortavex.Business.Job.Monitor
{
    public class CheckEmailsToSendService : IPortalHealthMonitoringService
    {
        private readonly TraceSource trace = new TraceSource("Portal.Service");
        private readonly IEmailSendingService emailSendingService = ContainerFactory.GetItem<IEmailSendingService>();

        public bool Execute()
        {
            return emailSendingService.ValidateEmailsToSend(trace);
        }
    }
}
