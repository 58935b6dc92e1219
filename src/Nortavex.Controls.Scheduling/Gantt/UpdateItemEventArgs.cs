/*
 * Holds the old and new start and end of a bar, sent with UpdateItem after a drop or resize.
 */
namespace Nortavex.Controls.Gantt
{
    using System;

    public class UpdateItemEventArgs
        : BaseItemEventArgs
    {
        public DateTime NewEndDate { get; set; }

        public DateTime NewStartDate { get; set; }

        public DateTime OldEndDate { get; set; }

        public DateTime OldStartDate { get; set; }
    }
}
