/*
 * Describes how one scheduled call is drawn: its time span, indication, colors, image and text.
 * Identity rests on the time interval alone, so two entries with different colors but the same
 * interval are equal and hash alike. Sorting orders entries by start time.
 */
using OblaTec.BW2Browser.Skin;
using DevExpress.XtraScheduler;
using System;
using System.Drawing;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
	// The Nortavex namespace holds a TimeInterval of its own (times of day); this one is the
	// scheduler's.
	using TimeInterval = DevExpress.XtraScheduler.TimeInterval;

	internal class CallAppearanceInfo : IEquatable<CallAppearanceInfo>, IComparable<CallAppearanceInfo>
	{
		public TimeInterval TimeInterval { get; set; }

		public CalendarIndication Indication { get; set; }

		public Color BgColor;

		public Image BgImage;

		public Color BorderColor;

		public String Text;

		public Color TextColor;

		public Int32 CompareTo(CallAppearanceInfo other)
		{
			return TimeInterval.Start.CompareTo(other.TimeInterval.Start);
		}

		public Boolean Equals(CallAppearanceInfo other)
		{
			if (other == null)
			{
				return false;
			}
			if (ReferenceEquals(this, other))
			{
				return true;
			}

			// Only TimeInterval is compared, and Object.Equals treats two null intervals as equal.
			return Object.Equals(TimeInterval, other.TimeInterval);
		}

		public override Boolean Equals(Object obj)
		{
			if (obj == null)
			{
				return false;
			}
			if (ReferenceEquals(this, obj))
			{
				return true;
			}

			// A derived type never equals a base instance here, even with the same interval.
			if (obj.GetType() != this.GetType())
			{
				return false;
			}

			return this.Equals((CallAppearanceInfo)obj);
		}

		public override Int32 GetHashCode()
		{
			// A null interval hashes to 0, in line with Equals treating null intervals as equal.
			return (TimeInterval != null ? TimeInterval.GetHashCode() : 0);
		}

		public static Boolean operator ==(CallAppearanceInfo left, CallAppearanceInfo right)
		{
			return Object.Equals(left, right);
		}

		public static Boolean operator !=(CallAppearanceInfo left, CallAppearanceInfo right)
		{
			return !Object.Equals(left, right);
		}

		public override String ToString()
		{
			return TimeInterval + " - " + Indication;
		}
	}
}
