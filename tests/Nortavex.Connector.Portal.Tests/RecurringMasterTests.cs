/*
 * Builds the master row of a recurring appointment and checks its invitation UID. A stored
 * CalendarUID column is returned unchanged. Without that column, the UID is built from the
 * logged-in portal's GUID together with the master and recurrence ids of the row.
 */
using Nortavex.Business.CRM.Activity;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Xunit;
using BS = Nortavex.Business.Constants;

namespace Nortavex.Connector.Portal.Tests
{
	/// <summary>The master row of a recurring appointment read for the connectors.</summary>
	public class RecurringMasterTests
	{
		private sealed class Row : PortalRawDataBase
		{
			public Row(Table table) : base(0, table) { }
		}

		private static Table Master(string calendarUid)
		{
			var t = new Table();
			t.Columns.Add("Recurrence_ID", DataTypeEnum.tLong);
			t.Columns.Add("Recurrence_BOID", DataTypeEnum.tLong);
			t.Columns.Add("Recurrence_Subject", DataTypeEnum.tString);
			t.Columns.Add("Recurrence_Master_Recurrence_ID", DataTypeEnum.tLong);
			t.Columns.Add("Recurrence_Priority_Dimension_ID", DataTypeEnum.tLong);
			t.Columns.Add("Recurrence_Private_Dimension_ID", DataTypeEnum.tLong);
			if (calendarUid != null)
				t.Columns.Add("Recurrence_CalendarUID", DataTypeEnum.tString);
			t.Rows.Add(1);
			t.SetValue(0, "Recurrence_ID", 21L);
			t.SetValue(0, "Recurrence_BOID", 22L);
			t.SetValue(0, "Recurrence_Subject", "Weekly");
			// Master_Recurrence_ID 12 and Recurrence_ID 21 are the two ids that appear, in that
			// order, in the expected built UID.
			t.SetValue(0, "Recurrence_Master_Recurrence_ID", 12L);
			if (calendarUid != null)
				t.SetValue(0, "Recurrence_CalendarUID", calendarUid);
			return t;
		}

		/// <summary>The stored UID wins; without one the UID is made from the portal and the root recurrence.</summary>
		[Fact]
		public void InvitationUidOfARecurringMaster()
		{
			// Registers the dimension GUIDs with ids on the logged-in portal before any master row
			// is read. The row has priority and private dimension columns that are left unset.
			var portal = LoggedInPortal.Begin();
			LoggedInPortal.Known(BS.Common.Dimensions.PriorityNormal.Guid, 501);
			LoggedInPortal.Known(BS.Common.Dimensions.SecurityPrivate.Guid, 511);
			LoggedInPortal.Known(BS.Common.Dimensions.SecurityTeam.Guid, 512);

			var stored = new PortalRecurringMaster(new Row(Master("uid-1@example.org")));
			Assert.Equal("uid-1@example.org", stored.InvitationUid);
			Assert.False(stored.IsDeleted);

			var made = new PortalRecurringMaster(new Row(Master(null)));
			Assert.Equal(new CalendarUid(portal.GUID, 12, 21).ToString(), made.InvitationUid);
		}
	}
}
