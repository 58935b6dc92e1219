// Stand-in for the `iCal` library's VCALENDAR (no registry serves it): wraps Ical.Net's Calendar,
// which does the parsing and writing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Ical.Net;
using Ical.Net.CalendarComponents;

namespace iCal
{
	public class iCalendar : IICalendar
	{
		private readonly EventList events;

		public iCalendar()
			: this(new Calendar())
		{
		}

		internal iCalendar(Calendar inner)
		{
			this.Inner = inner;
			this.events = new EventList(inner);
		}

		internal Calendar Inner { get; }

		public IUniqueComponentList<IEvent> Events => this.events;

		public string Method
		{
			get { return this.Inner.Method; }
			set { this.Inner.Method = value; }
		}

		/// <summary>
		/// Reads every VCALENDAR of the file; a file that is no iCalendar text throws.
		/// </summary>
		public static IICalendarCollection LoadFromFile(string filePath)
		{
			CalendarCollection calendars;
			using (var reader = new StreamReader(filePath, true))
			{
				calendars = CalendarCollection.Load(reader);
			}

			var result = new iCalendarCollection();
			foreach (var calendar in calendars)
			{
				result.Add(new iCalendar(calendar));
			}
			return result;
		}

		/// <summary>Adds a new, empty component of the given kind to this calendar.</summary>
		public T Create<T>() where T : Event, new()
		{
			var component = new T();
			this.events.Add(component);
			return component;
		}

		/// <summary>
		/// Adds an event; an event of another calendar is copied, so both calendars stay intact.
		/// </summary>
		public void AddChild(IEvent child)
		{
			if (child == null)
			{
				throw new ArgumentNullException(nameof(child));
			}

			var own = child as Event;
			if (own == null || own.Inner.Parent != null)
			{
				var copy = own != null ? new Event(own.Inner.Copy<CalendarEvent>()) : new Event();
				if (own == null)
				{
					copy.Summary = child.Summary;
					copy.Start = child.Start;
					copy.End = child.End;
					copy.Location = child.Location;
					copy.Description = child.Description;
					copy.Priority = child.Priority;
					copy.UID = child.UID;
				}
				own = copy;
			}
			this.events.Add(own);
		}

		/// <summary>The VEVENTs of one calendar, kept in the wrapped calendar.</summary>
		private sealed class EventList : IUniqueComponentList<IEvent>
		{
			private readonly Calendar owner;
			private readonly List<Event> items;

			public EventList(Calendar owner)
			{
				this.owner = owner;
				this.items = owner.Events.Select(x => new Event(x)).ToList();
			}

			public int Count => this.items.Count;

			public void Add(Event item)
			{
				this.owner.Events.Add(item.Inner);
				this.items.Add(item);
			}

			public IEnumerator<IEvent> GetEnumerator() => this.items.Cast<IEvent>().GetEnumerator();

			IEnumerator IEnumerable.GetEnumerator() => this.GetEnumerator();
		}
	}
}
