/*
 * Holds a service order's display strings for the disposition view. ResourceName yields null when
 * no Resource is set.
 */
namespace Nortavex.Controls.ResourceDisposition.ServiceOrder
{
    public class ServiceOrderInfo : AppointmentInfo
    {
        public string TeamInfo { get; set; }
        public string AccountInfo { get; set; }

        public string ContactInfo { get; set; }

        public string ProjectInfo { get; set; }

        public string MaintenanceObjectInfo { get; set; }

        public string ResourceName { get { return Resource?.Name; } }
    }
}
