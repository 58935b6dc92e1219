// Stand-in for the `iCal` library's VALARM ACTION values (no registry serves it).
using System;

namespace iCal
{
	public enum AlarmAction
	{
		Audio,
		Display,
		Email,
		Procedure
	}

	internal static class AlarmActionNames
	{
		public static string ToName(AlarmAction action)
		{
			return action.ToString().ToUpperInvariant();
		}

		public static AlarmAction Parse(string name)
		{
			AlarmAction action;
			return Enum.TryParse(name, true, out action) ? action : AlarmAction.Display;
		}
	}
}
