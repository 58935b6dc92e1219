/*
 * Plain data for one appointment in resource disposition: its resource, start, work hours and
 * duration, status and color, and which edits are allowed.
 */
using System;
using System.Drawing;

namespace Nortavex.Controls.ResourceDisposition
{
    public class AppointmentInfo : BaseEntityInfo
    {
        public ResourceInfo Resource { get; set; }

        /// <summary>
        /// Null when Resource is null, because of the null-conditional access.
        /// </summary>
        public string ResourceCode =>
            Resource?.Code;

        public DateTime? Start { get; set; }

        public double WorkHours { get; set; }

        public TimeSpan Duration { get; set; }

        public bool IsClosed { get; set; }

        public DateTime Created { get; set; }

        public long StatusId { get; set; }

        public Color? Color { get; set; }

        public bool ResizeAllowed { get; set; }
        public bool DragAndDropAllowed { get; set; }
        public bool DeleteAllowed { get; set; }
    }
}
