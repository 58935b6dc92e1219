/*
 * Describes how one time range of the calendar is painted: colors, image, text and a kind of
 * indication. Ordering uses only the start of TimeInterval, and equality and hashing use only the
 * whole TimeInterval. So the other fields never affect comparisons, and a sorted collection holds
 * at most one instance for each start time.
 */
using System;
using System.Drawing;
using OblaTec.BW2Browser.Skin;
using DevExpress.XtraScheduler;

namespace Nortavex.Controls.Calendar
{
    // The Nortavex namespace holds a TimeInterval of its own (times of day); this one is the
    // scheduler's.
    using TimeInterval = DevExpress.XtraScheduler.TimeInterval;

    public class CallAppearanceInfo : IEquatable<CallAppearanceInfo>, IComparable<CallAppearanceInfo>
    {
        public TimeInterval TimeInterval { get; set; }
        public CalendarIndication Indication { get; set; }
        public Color BgColor;
        public Color BorderColor;
        public Color TextColor;
        public Image BgImage;
        public string Text;
        /// <summary>
        /// Compares start times only, so two ranges with the same start and different ends sort as
        /// equal.
        /// </summary>
        public int CompareTo(CallAppearanceInfo other)
        {
            return TimeInterval.Start.CompareTo(other.TimeInterval.Start);
        }

        public bool Equals(CallAppearanceInfo other)
        {
            if (other == null)
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }
            // Equal intervals make two instances equal even when their colors, text or indication
            // differ.
            return TimeInterval.Equals(other.TimeInterval);
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }
            if (ReferenceEquals(this, obj))
            {
                return true;
            }
            if (obj.GetType() != GetType())
            {
                return false;
            }
            return Equals((CallAppearanceInfo)obj);
        }

        public override int GetHashCode()
        {
            unchecked
            {
                // Hashes the interval alone, which keeps the hash consistent with Equals.
                return TimeInterval.GetHashCode();
            }
        }

        public static bool operator ==(CallAppearanceInfo left, CallAppearanceInfo right)
        {
            // Calls the static object.Equals, which handles null on either side and then uses the
            // Equals override.
            return Equals(left, right);
        }

        public static bool operator !=(CallAppearanceInfo left, CallAppearanceInfo right)
        {
            return !Equals(left, right);
        }

        public override string ToString()
        {
            return TimeInterval + " - " + Indication;
        }
    }
}
