/*
 * Serializable settings that hold a dock layout as opaque bytes, two period-mode filters and two
 * long user-filter values.
 */
using System;

namespace Nortavex.Controls.PortalAdministration.StatisticsOverview
{
	[Serializable]
	public class StatisticsUserSettingsInfo
	{
		public byte[] DockLayout { get; set; }
		public PeriodMode ConcurentUserPeriodFilter { get; set; }
		public PeriodMode LatencyPeriodFilter { get; set; }
		public long LatencyUserFilter { get; set; }
		public long DBInfoUserFilter { get; set; }
	}
}
