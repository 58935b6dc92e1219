using System;
using System.Linq;
using System.Reflection;
using Nortavex.Business.Sales.Rental;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using OblaTec.BW2Browser.BusinessObjects;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// The job that sets rental object statuses from rental pauses.
    /// </summary>
    public class RentalObjectStatusUpdaterTests
    {
        [Fact]
        public void ARentalObjectLockedByAnotherSessionDoesNotStopTheOtherObjectsNorTheEndPass()
        {
            var portal = Program.Join();
            // A rental object with no tables of its own to read: the open stops at its lock.
            LoggedInPortal.SetField(Program.ObjectInfo(Constants.CustomerServices.Objects.RentalObject.Guid), "m_ItemTables", "");
            // The client's start item, through which the portal opens items.
            var start = portal.Application.StartItem;
            portal.Application.InitializedStartItem((BusinessItem)typeof(LoginItem).GetConstructors(BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).Single().Invoke(new object[] { portal.Application }));
            // Two objects whose rental is paused now.
            LoggedInPortal.Rows("SELECT RentalObject_ID, RentalPause_DateStart", "RentalObject_ID, RentalPause_DateStart, RentalPause_DateEnd, RentalObject_Status_Dimension_ID, SalesDocument_Number",
                7L, new DateTime(2026, 3, 2), new DateTime(2026, 3, 6), 1L, 41,
                8L, new DateTime(2026, 3, 2), new DateTime(2026, 3, 6), 1L, 42);
            // Two objects whose rental is in rent again.
            LoggedInPortal.Rows("SELECT RentalObject_ID, RentalObject_Status_Dimension_ID", "RentalObject_ID, RentalObject_Status_Dimension_ID, SalesDocument_Number",
                9L, 2L, 43,
                10L, 2L, 44);
            // Another session holds the lock on all of them.
            LoggedInPortal.Rows("FROM tbw2ItemsLocks", "ItemLock_Item_ID, ItemLock_Session_Guid", 7L, "other");

            try
            {
                new RentalObjectStatusUpdater(portal).UpdateStatus();
            }
            finally
            {
                portal.Application.InitializedStartItem(start);
            }

            // Each pass still tries its second object.
            Assert.Contains(LoggedInPortal.Statements, s => s.Contains("FROM tbw2ItemsLocks WHERE ItemLock_Item_ID = 8 "));
            Assert.Contains(LoggedInPortal.Statements, s => s.Contains("FROM tbw2ItemsLocks WHERE ItemLock_Item_ID = 10 "));
        }

        [Fact]
        public void APauseWithoutEndCoversNowUpToItsRentalsReturnDateInBothPasses()
        {
            var portal = Program.Join();

            new RentalObjectStatusUpdater(portal).UpdateStatus();

            // The start pass finds the paused rental and the end pass leaves it out.
            Assert.Equal(2, LoggedInPortal.Statements.Count(s => s.Contains("GETDATE() BETWEEN RentalPause_DateStart AND COALESCE(RentalPause_DateEnd, RentalDocument_DateIn)")));
        }
    }
}
