/*
 * Calendar items for one team, exported to a file named after the team's cached Team_Name, for
 * example cal_Team_Sales.ics.
 */
using System;

namespace Nortavex.Connectivity.Calendar.Exporter
{

	public class TeamCalendarItems : PortalCalendarItems
	{
		public long TeamId { get; private set; }

		public override string FilePath
		{
			get
			{
				return this.GetFilePath("Team", Portal.Cache.GetCachedValue(this.TeamId, "Team_Name"));
			}
		}

		public TeamCalendarItems(long teamId, String filePathTemplate)
			: base(filePathTemplate)
		{
			this.TeamId = teamId;
		}
	}
}
