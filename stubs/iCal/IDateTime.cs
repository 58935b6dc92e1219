// Stand-in for the `iCal` library's date-time interface (no registry serves it): the members the
// parts call.
using System;

namespace iCal
{
	public interface IDateTime
	{
		/// <summary>The value as written in the file (UTC, zoned or floating).</summary>
		DateTime Value { get; }

		/// <summary>The value in the machine's local time; floating and date-only values as they are.</summary>
		DateTime Local { get; }

		/// <summary>The date part of the value, at midnight.</summary>
		DateTime Date { get; }
	}
}
