/*
 * Configures the resource disposition view for rental object usage. It tells the base view which
 * appointment properties exist as columns, and it builds the multi-line tooltip text for one usage
 * entry from the column captions and the entry's display strings.
 */
using DevExpress.XtraGrid.Views.Layout;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Controls.Style;
using Nortavex.Utils;

namespace Nortavex.Controls.ResourceDisposition.RentalObject
{
    internal class RentalObjectDispositionView : ResourceDispositionView<ResourceInfo, RentalObjectUsageInfo>, IRentalObjectDispositionView
    {
        public RentalObjectDispositionView(IViewStyleManager<LayoutView> viewStyleManager) : base(viewStyleManager)
        {
        }

        /// <summary>
        /// Maps each property name to its caption, display format and visibility. All four columns
        /// here start hidden and none has a format.
        /// </summary>
        protected override IDictionary<string, (string Caption, string Format, bool Visible)> GetAppointmentColumns()
        {
            return new Dictionary<string, (string Caption, string Format, bool Visible)>()
            {
                { nameof(RentalObjectUsageInfo.AccountInfo), ("Account", null, false) },
                { nameof(RentalObjectUsageInfo.ContactInfo), ("*AccountContact_ID", null, false) },
                { nameof(RentalObjectUsageInfo.ProjectInfo), ("*_Project_ID", null, false) },
                { nameof(RentalObjectUsageInfo.RentalObjectInfo), ("*_RentalObject_ID", null, false) }
            };
        }
        protected override string GetAppointmentToolTipSubject(RentalObjectUsageInfo appointment)
        {
            // The lone NewLine item combined with the join below puts three line breaks after the
            // subject. For example, subject S and object O give S, two blank lines, then the
            // object line.
            var subjectList = new List<string>()
            {
                GetAppointmentSubject(appointment),
                System.Environment.NewLine,
                $"{GetColumnCaption(nameof(RentalObjectUsageInfo.RentalObjectInfo))}: {appointment.RentalObjectInfo}",
            };

            // The object line is always present. The account, contact and project lines appear
            // only when IsEmpty reports false for their value, and they keep this order.
            if (!appointment.AccountInfo.IsEmpty())
            {
                subjectList.Add($"{GetColumnCaption(nameof(RentalObjectUsageInfo.AccountInfo))}: {appointment.AccountInfo}");
            }
            if (!appointment.ContactInfo.IsEmpty())
            {
                subjectList.Add($"{GetColumnCaption(nameof(RentalObjectUsageInfo.ContactInfo))}: {appointment.ContactInfo}");
            }
            if (!appointment.ProjectInfo.IsEmpty())
            {
                subjectList.Add($"{GetColumnCaption(nameof(RentalObjectUsageInfo.ProjectInfo))}: {appointment.ProjectInfo}");
            }

            return string.Join(System.Environment.NewLine, subjectList);
        }
    }
}
