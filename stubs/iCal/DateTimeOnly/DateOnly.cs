// Stand-in for System.DateOnly of the Portable.System.DateTimeOnly package (no registry serves it):
// the members Ical.Net 5 calls on .NET Framework/Mono.
namespace System
{
	public readonly struct DateOnly : IEquatable<DateOnly>, IComparable<DateOnly>, IComparable
	{
		// Days since 1 January 0001.
		private readonly int dayNumber;

		private DateOnly(int dayNumber, bool unused)
		{
			this.dayNumber = dayNumber;
		}

		public DateOnly(int year, int month, int day)
			: this((int)(new DateTime(year, month, day).Ticks / TimeSpan.TicksPerDay), true)
		{
		}

		private DateTime AsDateTime => new DateTime(this.dayNumber * TimeSpan.TicksPerDay);

		public int Year => this.AsDateTime.Year;

		public int Month => this.AsDateTime.Month;

		public int Day => this.AsDateTime.Day;

		public DayOfWeek DayOfWeek => this.AsDateTime.DayOfWeek;

		public DateOnly AddDays(int value) => FromDateTime(this.AsDateTime.AddDays(value));

		public DateOnly AddMonths(int value) => FromDateTime(this.AsDateTime.AddMonths(value));

		public DateOnly AddYears(int value) => FromDateTime(this.AsDateTime.AddYears(value));

		public DateTime ToDateTime(TimeOnly time) => this.AsDateTime + time.ToTimeSpan();

		public static DateOnly FromDateTime(DateTime dateTime) => new DateOnly((int)(dateTime.Ticks / TimeSpan.TicksPerDay), true);

		public bool Equals(DateOnly other) => this.dayNumber == other.dayNumber;

		public override bool Equals(object obj) => obj is DateOnly other && this.Equals(other);

		public override int GetHashCode() => this.dayNumber;

		public int CompareTo(DateOnly other) => this.dayNumber.CompareTo(other.dayNumber);

		/// <summary>
		/// A non-DateOnly object gives 1 here; System.DateOnly throws ArgumentException unless it
		/// is null.
		/// </summary>
		public int CompareTo(object obj) => obj is DateOnly other ? this.CompareTo(other) : 1;

		public static bool operator ==(DateOnly left, DateOnly right) => left.Equals(right);

		public static bool operator !=(DateOnly left, DateOnly right) => !left.Equals(right);

		public static bool operator <(DateOnly left, DateOnly right) => left.dayNumber < right.dayNumber;

		public static bool operator >(DateOnly left, DateOnly right) => left.dayNumber > right.dayNumber;

		public static bool operator <=(DateOnly left, DateOnly right) => left.dayNumber <= right.dayNumber;

		public static bool operator >=(DateOnly left, DateOnly right) => left.dayNumber >= right.dayNumber;

		public override string ToString() => this.AsDateTime.ToString("d");

		/// <summary>
		/// Passed to DateTime unchecked: time specifiers print midnight and "o" adds a time, where
		/// System.DateOnly throws FormatException or writes the date alone.
		/// </summary>
		public string ToString(string format) => this.AsDateTime.ToString(format);

		public string ToString(IFormatProvider provider) => this.AsDateTime.ToString("d", provider);

		public string ToString(string format, IFormatProvider provider) => this.AsDateTime.ToString(format, provider);
	}
}
