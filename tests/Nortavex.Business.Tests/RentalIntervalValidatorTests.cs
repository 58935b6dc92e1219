using System;
using Nortavex.Business.Sales.Rental;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// The checks a rental note runs on its rental period when it is saved.
    /// </summary>
    public class RentalIntervalValidatorTests
    {
        [Fact]
        public void ARentalInsideAnOpenPauseOfAnotherRentalOnTheObjectIsAllowed()
        {
            Program.Join();
            // Rental note 20 has object 5 for March and is paused from 5 March with no end date,
            // so up to its rent-in date; rental note 10 takes the object from 10 to 20 March.
            LoggedInPortal.Rows("FROM terpRentalDocuments", "Item_ID, Item_BOID, RentalDocument_ID, RentalDocument_DateOut, RentalDocument_DateIn",
                20L, Constants.CustomerServices.Objects.RentalNote.Id, 20L, new DateTime(2026, 3, 1), new DateTime(2026, 3, 31, 23, 0, 0),
                21L, Constants.CustomerServices.Objects.RentalPause.Id, 20L, new DateTime(2026, 3, 5), new DateTime(2026, 3, 31, 23, 0, 0));

            ContainerFactory.GetItem<IRentalIntervalValidator>().AssertRentalNoteInterval(10, 5,
                new DateTimeInterval(new DateTime(2026, 3, 10), new DateTime(2026, 3, 20)));

            // The open pause of the other rental is loaded: its missing end counts as its rental's
            // rent-in date in the filter as in the selected columns.
            Assert.Contains(LoggedInPortal.Statements, s => s.Contains("AND COALESCE(RentalPause_DateEnd, RentalDocument_DateIn) >= "));
        }
    }
}
