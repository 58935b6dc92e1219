/*
 * Health check that hands attachment validation to the container-resolved document service, giving
 * it this portal and the check's trace source, and returns that service's result unchanged.
 */
using OblaTec.BW2Browser;
using System.Diagnostics;
using Nortavex.Business.CRM.Documents;
using Nortavex.Diagnostics;

namespace Nortavex.Business.Job.Monitor
{
    public class CheckOrphanAttachmentsService : IPortalHealthMonitoringService
    {
        private readonly Portal portal;
        private readonly TraceSource trace = new TraceSource("Portal.Service");
        private readonly IDocumentService documentService =
            ContainerFactory.GetItem<IDocumentService>();

        public CheckOrphanAttachmentsService(Portal portal)
        {
            this.portal = portal;
        }

        public bool Execute()
        {
            return documentService.ValidateAttachments(portal, trace);
        }
    }
}
