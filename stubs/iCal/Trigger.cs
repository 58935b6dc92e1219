// Stand-in for the `iCal` library's alarm TRIGGER (no registry serves it): wraps Ical.Net's Trigger.
using System;
using Ical.Net.DataTypes;

namespace iCal
{
	public class Trigger
	{
		/// <summary>A trigger relative to the event start; a negative span fires before it.</summary>
		public Trigger(TimeSpan offset)
			: this(new Ical.Net.DataTypes.Trigger(Ical.Net.DataTypes.Duration.FromTimeSpanExact(offset)))
		{
		}

		internal Trigger(Ical.Net.DataTypes.Trigger inner)
		{
			this.Inner = inner;
		}

		internal Ical.Net.DataTypes.Trigger Inner { get; }

		public TimeSpan? Duration => this.Inner.Duration?.ToTimeSpanUnspecified();
	}
}
