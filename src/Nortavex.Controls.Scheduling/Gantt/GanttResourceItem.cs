using System;

namespace Nortavex.Controls.Gantt
{
    /// <inheritdoc cref="IEquatable{T}" />
    public class GanttResourceItem
        : IEquatable<GanttResourceItem>
    {
        /// <summary>
        ///     Constructor of class GanttResourceItem.
        /// </summary>
        /// <param name="id">Unique identifier.</param>
        public GanttResourceItem(Int64 id)
        {
            // Id is the only value that equality and hashing use, and it cannot change after
            // construction, so an item's hash stays stable while it sits in a set or dictionary.
            Id = id;
        }

        /// <summary>
        ///     Date of expired.
        /// </summary>
        public DateTime? EndDate { get; set; }

        /// <summary>
        ///     Unique identifier.
        /// </summary>
        public Int64 Id { get; private set; }

        /// <summary>
        ///     Unique identifier of parent resource.
        /// </summary>
        public Int64 ParentId { get; set; }

        /// <summary>
        ///     Date of start.
        /// </summary>
        public DateTime? StartDate { get; set; }

        /// <summary>
        ///     Headline.
        /// </summary>
        public String Title { get; set; }

        /// <summary>
        ///     Order of resource items.
        /// </summary>
        public Double Order { get; set; }

        /// <summary>
        ///     Creation of instance from instance of type <see cref="GanttItem" />
        /// </summary>
        /// <param name="ganttItem">Item of calendar.</param>
        /// <param name="parentId">Parent identifier</param>
        /// <param name="order">Order</param>
        public static GanttResourceItem CreateFromGanttItem(GanttItem ganttItem, Int64 parentId = 0, Double order = 0)
        {
            if (ganttItem == null)
            {
                throw new ArgumentNullException(nameof(ganttItem));
            }

            // The new item copies start, end and title from the calendar item; parent and order
            // default to 0 when the caller passes nothing.
            return new GanttResourceItem(ganttItem.Id)
            {
                EndDate = ganttItem.EndDate,
                StartDate = ganttItem.StartDate,
                Title = ganttItem.Title,
                ParentId = parentId,
                Order = order
            };
        }

        #region Equatable

        /// <inheritdoc cref="object.Equals(object)" />
        public static Boolean operator ==(GanttResourceItem left, GanttResourceItem right)
        {
            // The static object.Equals handles nulls on either side before calling the overridden
            // Equals, so comparing two nulls yields true and no exception is thrown.
            return Equals(left, right);
        }

        /// <inheritdoc cref="object.Equals(object)" />
        public static Boolean operator !=(GanttResourceItem left, GanttResourceItem right)
        {
            return !Equals(left, right);
        }

        /// <inheritdoc cref="IEquatable{T}" />
        public Boolean Equals(GanttResourceItem? other)
        {
            if (other is null)
            {
                return false;
            }

            if (ReferenceEquals(this, other))
            {
                return true;
            }

            // Two items with the same Id count as equal even when title, dates, parent or order
            // differ.
            return Id == other.Id;
        }

        /// <inheritdoc cref="object.Equals(object)" />
        public override Boolean Equals(Object? obj)
        {
            if (obj is null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // An exact type check keeps equality symmetric, so a derived type never equals a base
            // instance that has the same Id.
            if (obj.GetType() != GetType())
            {
                return false;
            }

            return Equals((GanttResourceItem) obj);
        }

        /// <inheritdoc cref="object.GetHashCode()" />
        public override Int32 GetHashCode()
        {
            // This is consistent with Equals, which compares only Id.
            return Id.GetHashCode();
        }

        #endregion
    }
}
