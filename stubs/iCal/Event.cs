// Stand-in for the `iCal` library's VEVENT (no registry serves it): wraps Ical.Net's CalendarEvent.
using System.Collections.Generic;
using Ical.Net.CalendarComponents;

namespace iCal
{
	public class Event : IEvent
	{
		public Event()
			: this(new CalendarEvent())
		{
		}

		internal Event(CalendarEvent inner)
		{
			this.Inner = inner;
			this.Alarms = new AlarmList(inner);
		}

		internal CalendarEvent Inner { get; }

		public string Summary
		{
			get { return this.Inner.Summary; }
			set { this.Inner.Summary = value; }
		}

		public IDateTime Start
		{
			get { return iCalDateTime.Wrap(this.Inner.DtStart); }
			set { this.Inner.DtStart = iCalDateTime.Unwrap(value); }
		}

		public IDateTime End
		{
			get { return iCalDateTime.Wrap(this.Inner.DtEnd); }
			set { this.Inner.DtEnd = iCalDateTime.Unwrap(value); }
		}

		public string Location
		{
			get { return this.Inner.Location; }
			set { this.Inner.Location = value; }
		}

		public string Description
		{
			get { return this.Inner.Description; }
			set { this.Inner.Description = value; }
		}

		public int Priority
		{
			get { return this.Inner.Priority; }
			set { this.Inner.Priority = value; }
		}

		/// <summary>CLASS: PUBLIC, PRIVATE, CONFIDENTIAL.</summary>
		public string Class
		{
			get { return this.Inner.Class; }
			set { this.Inner.Class = value; }
		}

		public IList<string> Resources
		{
			get { return this.Inner.Resources; }
			set { this.Inner.Resources = value; }
		}

		public ICollection<Alarm> Alarms { get; }

		public string UID
		{
			get { return this.Inner.Uid; }
			set { this.Inner.Uid = value; }
		}

		/// <summary>The VALARMs of one event, kept in the wrapped event.</summary>
		private sealed class AlarmList : List<Alarm>, ICollection<Alarm>
		{
			private readonly CalendarEvent owner;

			public AlarmList(CalendarEvent owner)
			{
				this.owner = owner;
				foreach (var alarm in owner.Alarms)
				{
					base.Add(new Alarm(alarm));
				}
			}

			void ICollection<Alarm>.Add(Alarm item)
			{
				base.Add(item);
				this.owner.Alarms.Add(item.Inner);
			}

			bool ICollection<Alarm>.Remove(Alarm item)
			{
				this.owner.Alarms.Remove(item.Inner);
				return base.Remove(item);
			}

			void ICollection<Alarm>.Clear()
			{
				this.owner.Alarms.Clear();
				base.Clear();
			}
		}
	}
}
