// Stand-in for the `iCal` library's VALARM (no registry serves it): wraps Ical.Net's Alarm.
namespace iCal
{
	public class Alarm
	{
		public Alarm()
			: this(new Ical.Net.CalendarComponents.Alarm())
		{
		}

		internal Alarm(Ical.Net.CalendarComponents.Alarm inner)
		{
			this.Inner = inner;
		}

		internal Ical.Net.CalendarComponents.Alarm Inner { get; }

		public Trigger Trigger
		{
			get { return this.Inner.Trigger == null ? null : new Trigger(this.Inner.Trigger); }
			set { this.Inner.Trigger = value?.Inner; }
		}

		public AlarmAction Action
		{
			get { return AlarmActionNames.Parse(this.Inner.Action); }
			set { this.Inner.Action = AlarmActionNames.ToName(value); }
		}

		public int Repeat
		{
			get { return this.Inner.Repeat; }
			set { this.Inner.Repeat = value; }
		}
	}
}
