// Stand-in for the `iCal` library's date-time (no registry serves it): wraps Ical.Net's CalDateTime.
using System;
using Ical.Net.DataTypes;

namespace iCal
{
	public class iCalDateTime : IDateTime
	{
		internal iCalDateTime(CalDateTime inner)
		{
			this.Inner = inner;
		}

		/// <summary>
		/// A value without a time of day is a date; otherwise a UTC value stays UTC and a local or
		/// unspecified value is written without zone (floating).
		/// </summary>
		public iCalDateTime(DateTime value)
			: this(Create(value, value.TimeOfDay != TimeSpan.Zero && value.Kind == DateTimeKind.Utc ? CalDateTime.UtcTzId : null, value.TimeOfDay != TimeSpan.Zero))
		{
		}

		/// <summary>
		/// CalDateTime(DateTime, string, bool) by reflection: the compiler would else need the
		/// strong-named Portable.System.DateTimeOnly that its other constructors name.
		/// </summary>
		private static CalDateTime Create(DateTime value, string tzId, bool hasTime)
		{
			return (CalDateTime)Activator.CreateInstance(typeof(CalDateTime), value, tzId, hasTime);
		}

		internal CalDateTime Inner { get; }

		public DateTime Value => this.Inner.Value;

		public DateTime Local
		{
			get
			{
				if (this.Inner.IsFloating)
				{
					return DateTime.SpecifyKind(this.Inner.Value, DateTimeKind.Local);
				}
				return this.Inner.AsUtc.ToLocalTime();
			}
		}

		public DateTime Date => this.Local.Date;

		internal static iCalDateTime Wrap(CalDateTime value)
		{
			return value == null ? null : new iCalDateTime(value);
		}

		internal static CalDateTime Unwrap(IDateTime value)
		{
			if (value == null)
			{
				return null;
			}
			return value is iCalDateTime own ? own.Inner : new iCalDateTime(value.Value).Inner;
		}

		public override string ToString()
		{
			return this.Inner.ToString();
		}
	}
}
