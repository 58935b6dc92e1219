/*
 * Configures the resource disposition view for service orders. It declares the order properties
 * the base view shows as appointment columns, and it builds each order's tooltip from the column
 * captions and the order's values. The tooltip follows the same layout as the rental object one,
 * with scheduled hours in place of the object line and an extra team line.
 */
using DevExpress.XtraGrid.Views.Layout;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Controls.Style;
using Nortavex.Utils;

namespace Nortavex.Controls.ResourceDisposition.ServiceOrder
{
    internal class ServiceOrderDispositionView : ResourceDispositionView<ResourceInfo, ServiceOrderInfo>, IServiceOrderDispositionView
    {
        public ServiceOrderDispositionView(IViewStyleManager<LayoutView> viewStyleManager) : base(viewStyleManager)
        {
        }
        /// <summary>
        /// There are eleven entries. Only Code, Name, WorkHours and TeamInfo start visible, and
        /// only Start has a format, the standard long date pattern "D".
        /// </summary>
        protected override IDictionary<string, (string Caption, string Format, bool Visible)> GetAppointmentColumns()
        {
            return new Dictionary<string, (string Caption, string Format, bool Visible)>()
            {
                { nameof(ServiceOrderInfo.Code), ("Number", null, true)},
                { nameof(ServiceOrderInfo.Name), ("Subject", null, true)},
                { nameof(ServiceOrderInfo.Created), ("Case_ReportedDate", null, false) },
                { nameof(ServiceOrderInfo.AccountInfo), ("Account", null, false) },
                { nameof(ServiceOrderInfo.ContactInfo), ("*AccountContact_ID", null, false) },
                { nameof(ServiceOrderInfo.ProjectInfo), ("*_Project_ID", null, false) },
                { nameof(ServiceOrderInfo.MaintenanceObjectInfo), ("*MaintenanceObject_ID", null, false) },
                { nameof(ServiceOrderInfo.ResourceName), ("*_AssignedTo_Personnel_ID", null, false) },
                { nameof(ServiceOrderInfo.Start), ("*StartDate", "D", false) },
                { nameof(ServiceOrderInfo.WorkHours), ("Case_ScheduledHours", null, true) },
                { nameof(ServiceOrderInfo.TeamInfo), ("*_AssignedTo_Team_ID", null, true)},
            };
        }

        protected override string GetAppointmentToolTipSubject(ServiceOrderInfo appointment)
        {
            // Hours are shown as a TimeSpan in its default form: 1.5 becomes 01:30:00 and 26
            // becomes 1.02:00:00. The NewLine item and the join leave two blank lines after the
            // subject.
            var subjectList = new List<string>()
            {
                GetAppointmentSubject(appointment),
                System.Environment.NewLine,
                $"{GetColumnCaption(nameof(ServiceOrderInfo.WorkHours))}: {System.TimeSpan.FromHours(appointment.WorkHours)}",
            };

            // The account, contact, project and team lines follow in that order, each added only
            // when IsEmpty reports false for its value.
            if (!appointment.AccountInfo.IsEmpty())
            {
                subjectList.Add($"{GetColumnCaption(nameof(ServiceOrderInfo.AccountInfo))}: {appointment.AccountInfo}");
            }
            if (!appointment.ContactInfo.IsEmpty())
            {
                subjectList.Add($"{GetColumnCaption(nameof(ServiceOrderInfo.ContactInfo))}: {appointment.ContactInfo}");
            }
            if (!appointment.ProjectInfo.IsEmpty())
            {
                subjectList.Add($"{GetColumnCaption(nameof(ServiceOrderInfo.ProjectInfo))}: {appointment.ProjectInfo}");
            }

            if (!appointment.TeamInfo.IsEmpty())
            {
                subjectList.Add($"{GetColumnCaption(nameof(ServiceOrderInfo.TeamInfo))}: {appointment.TeamInfo}");
            }

            return string.Join(System.Environment.NewLine, subjectList);
        }
    }
}
