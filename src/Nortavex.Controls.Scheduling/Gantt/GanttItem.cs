/*
 * Describes one bar for the Gantt manager: its Id, dates, resource row, progress and whether it
 * may be dragged or resized. Two items are equal when their Ids match, whatever their other
 * values.
 */
namespace Nortavex.Controls.Gantt
{
    using System;

    public class GanttItem
        : IEquatable<GanttItem>
    {
        /// <summary>
        /// New items start out draggable and resizable, and callers can turn either off per item.
        /// </summary>
        public GanttItem(long id, GanttItemType type)
        {
            Type = type;
            Id = id;

            AllowDrag = true;
            AllowResize = true;
        }

        #region IEquatable members

        /// <summary>
        /// Both operators go through object.Equals, so two nulls are equal and a null never equals
        /// an item.
        /// </summary>
        public static bool operator ==(GanttItem left, GanttItem right)
        {
            return Equals(left, right);
        }

        public static bool operator !=(GanttItem left, GanttItem right)
        {
            return !Equals(left, right);
        }

        public bool Equals(GanttItem other)
        {
            if (other is null)
                return false;

            if (ReferenceEquals(this, other))
                return true;

            return Id == other.Id;
        }

        public override bool Equals(object obj)
        {
            if (obj is null)
                return false;

            if (ReferenceEquals(this, obj))
                return true;

            // The exact runtime types must match, so here a subclass instance and a base instance
            // with the same Id differ. Equals(GanttItem) does not check the type.
            if (obj.GetType() != GetType())
                return false;

            return Equals((GanttItem)obj);
        }

        public override int GetHashCode()
        {
            // Id has a private setter, so the hash stays fixed after construction.
            return Id.GetHashCode();
        }

        #endregion

        public long BusinessObjectId { get; set; }

        public DateTime? EndDate { get; set; }

        public long Id { get; private set; }

        public double PercentComplete { get; set; }

        public long ResourceId { get; set; }

        public DateTime? StartDate { get; set; }

        public string Title { get; set; }

        public GanttItemType Type { get; set; }

        public bool AllowDrag { get; set; }

        public bool AllowResize { get; set; }
    }
}
