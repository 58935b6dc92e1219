// Stand-in for DevExpress.XtraScheduler appointments (no registry serves DevExpress): an
// appointment with its interval, texts, status, id and custom fields; a time interval; a time of
// day interval.
using System;
using System.Collections.Generic;

namespace DevExpress.XtraScheduler
{
    public interface IPersistentObject
    {
        bool IsDisposed { get; }

        object Id { get; }
    }

    public class Appointment : IPersistentObject
    {
        public Appointment(AppointmentType type)
        {
            Type = type;
        }

        public AppointmentType Type { get; }

        public object Id { get; internal set; }

        public DateTime Start { get; set; }

        public DateTime End { get; set; }

        public TimeSpan Duration
        {
            get => End - Start;
            set => End = Start + value;
        }

        public string Subject { get; set; }

        public string Description { get; set; }

        public string Location { get; set; }

        public bool AllDay { get; set; }

        public object StatusKey { get; set; }

        public object ResourceId { get; set; }

        /// <summary>How much of the work is done, 0 to 100.</summary>
        public int PercentComplete { get; set; }

        public CustomFieldCollection CustomFields { get; } = new CustomFieldCollection();

        /// <summary>The data row the appointment stands for (null unless set or made from a data source).</summary>
        public object RowHandle { get; set; }

        public bool IsDisposed { get; private set; }

        public TimeInterval Interval => new TimeInterval(Start, End);

        public void Delete()
        {
            IsDisposed = true;
        }
    }

    /// <summary>Values kept with an appointment under a name.</summary>
    public class CustomFieldCollection
    {
        private readonly Dictionary<string, object> values = new Dictionary<string, object>();

        public object this[string name]
        {
            get => values.TryGetValue(name, out var value) ? value : null;
            set => values[name] = value;
        }
    }

    /// <summary>A row of a timeline or Gantt view; appointments name it by ResourceId.</summary>
    public class Resource : IPersistentObject
    {
        public Resource(object id, string caption)
        {
            Id = id;
            Caption = caption;
        }

        public object Id { get; set; }

        public string Caption { get; set; }

        public object ParentId { get; set; }

        public object RowHandle { get; set; }

        public bool Visible { get; set; } = true;

        public bool IsDisposed => false;
    }

    /// <summary>Appointment DependentId starts after appointment ParentId ends.</summary>
    public class AppointmentDependency
    {
        public AppointmentDependency(object parentId, object dependentId)
        {
            ParentId = parentId;
            DependentId = dependentId;
        }

        public object ParentId { get; }

        public object DependentId { get; }
    }

    public enum AppointmentType
    {
        Normal,
        Pattern,
        Occurrence,
        ChangedOccurrence,
        DeletedOccurrence,
    }

    public class TimeInterval : IEquatable<TimeInterval>
    {
        public TimeInterval(DateTime start, DateTime end)
        {
            Start = start;
            End = end < start ? start : end;
        }

        public TimeInterval(DateTime start, TimeSpan duration)
            : this(start, start + duration)
        {
        }

        public DateTime Start { get; set; }

        public DateTime End { get; set; }

        public TimeSpan Duration => End - Start;

        /// <summary>True when the intervals share time (touching ends count for empty intervals).</summary>
        public bool IntersectsWith(TimeInterval other)
        {
            return other != null && Start < other.End && other.Start < End
                || (Duration == TimeSpan.Zero && Start >= other.Start && Start < other.End);
        }

        public bool Contains(DateTime date)
        {
            return Start <= date && date < End;
        }

        public bool Contains(TimeInterval interval)
        {
            return interval != null && Start <= interval.Start && interval.End <= End;
        }

        public bool Equals(TimeInterval other)
        {
            return other != null && Start == other.Start && End == other.End;
        }

        public override bool Equals(object obj)
        {
            return Equals(obj as TimeInterval);
        }

        public override int GetHashCode()
        {
            return Start.GetHashCode() ^ End.GetHashCode();
        }

        public override string ToString()
        {
            return Start + " - " + End;
        }
    }

    /// <summary>The part of the day that is worked (or printed).</summary>
    public class WorkTimeInterval : TimeOfDayInterval
    {
        public WorkTimeInterval(TimeSpan start, TimeSpan end)
            : base(start, end)
        {
        }
    }

    public class TimeOfDayInterval
    {
        public TimeOfDayInterval(TimeSpan start, TimeSpan end)
        {
            Start = start;
            End = end;
        }

        public TimeSpan Start { get; set; }

        public TimeSpan End { get; set; }

        public TimeSpan Duration => End - Start;

        public bool Contains(TimeSpan time)
        {
            return Start <= time && time < End;
        }
    }
}
