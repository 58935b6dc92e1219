// Stand-in for System.TimeOnly of the Portable.System.DateTimeOnly package (no registry serves it):
// the members Ical.Net 5 calls on .NET Framework/Mono.
namespace System
{
	public readonly struct TimeOnly : IEquatable<TimeOnly>, IComparable<TimeOnly>, IComparable
	{
		// Ticks since midnight.
		private readonly long ticks;

		private TimeOnly(long ticks)
		{
			this.ticks = ticks;
		}

		/// <summary>
		/// Out-of-range parts roll over through TimeSpan here (hour 25 gives a value past one day),
		/// where System.TimeOnly throws ArgumentOutOfRangeException.
		/// </summary>
		public TimeOnly(int hour, int minute, int second)
			: this(new TimeSpan(hour, minute, second).Ticks)
		{
		}

		public static TimeOnly MinValue => new TimeOnly(0L);

		public int Hour => this.ToTimeSpan().Hours;

		public int Minute => this.ToTimeSpan().Minutes;

		public int Second => this.ToTimeSpan().Seconds;

		public TimeSpan ToTimeSpan() => new TimeSpan(this.ticks);

		public static TimeOnly FromDateTime(DateTime dateTime) => new TimeOnly(dateTime.TimeOfDay.Ticks);

		public bool Equals(TimeOnly other) => this.ticks == other.ticks;

		public override bool Equals(object obj) => obj is TimeOnly other && this.Equals(other);

		public override int GetHashCode() => this.ticks.GetHashCode();

		public int CompareTo(TimeOnly other) => this.ticks.CompareTo(other.ticks);

		public int CompareTo(object obj) => obj is TimeOnly other ? this.CompareTo(other) : 1;

		public static bool operator ==(TimeOnly left, TimeOnly right) => left.Equals(right);

		public static bool operator !=(TimeOnly left, TimeOnly right) => !left.Equals(right);

		public override string ToString() => new DateTime(this.ticks).ToString("t");
	}
}
