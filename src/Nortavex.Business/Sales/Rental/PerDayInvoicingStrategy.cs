/*
 * Builds the invoice lines for a rental billed per working day, with one list for the final
 * invoice and one for a monthly partial invoice. Both rely on the base class for the rental
 * interval, transport costs, fuel quantity, existing invoice items and working-day counts. The
 * partial list subtracts what ExistingInvoiceItems already cover, so it yields only amounts not
 * yet billed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.ResourceDisposition;
using Nortavex.Utils;

namespace Nortavex.Business.Sales.Rental
{
    public class PerDayInvoicingStrategy : RentalInvoicingStrategy, IRentalInvoicingStrategy
    {
        public PerDayInvoicingStrategy(ITimeService timeService, IEmployeeCalendarInfo employeeCalendar)
            : base(timeService, employeeCalendar)
        { }

        /// <summary>
        /// Final invoice: working days up to the rental end, one provision item, then transport,
        /// flat rate and fuel only when above zero.
        /// </summary>
        public IReadOnlyList<RentalInvoicingItem> GetInvoiceItems()
        {
            int numberOfWorkDays = GetNumberOfWorkDaysToDate(RentalInterval.End);

            List<RentalInvoicingItem> ret = new List<RentalInvoicingItem>()
            {
                new RentalInvoicingItem() {ItemType = RentalInvoicingItemTypes.Rent, Quantity = numberOfWorkDays},
                new RentalInvoicingItem() {ItemType = RentalInvoicingItemTypes.Provision, Quantity = 1 },
            };

            // Each AdditionalCosts carries either a quantity or a flat rate, so the to and from
            // quantities are summed into one transport line; for example, 2 and 3 give a quantity
            // of 5.
            decimal transportCost = TransportToLocation.Quantity + TransportFromLocation.Quantity;

            if (transportCost > 0)
            {
                ret.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.Transportation, Quantity = transportCost });
            }

            // Flat rates go on their own line with quantity 1 and the summed amount as the price;
            // for example, 40 and 60 give one item priced 100.
            decimal transportFlatRate = TransportToLocation.FlatRate + TransportFromLocation.FlatRate;

            if (transportFlatRate > 0)
            {
                ret.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.TransportationFlatRate, Quantity = 1, Price = transportFlatRate});
            }

            if (FuelRefillQuantity > 0)
            {
                ret.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.FuelRefill, Quantity = FuelRefillQuantity });
            }

            return ret;
        }

        public IReadOnlyList<RentalInvoicingItem> GetPartialInvoiceItems()
        {
            // The cut-off is the last day of the previous month: on 15 March the end date is the
            // last day of February.
            DateTime firstDayOfMonth = timeService.Today.FirstDayOfMonth();
            DateTime endDate = firstDayOfMonth.AddDays(-1);
            int numberOfWorkDays = GetNumberOfWorkDaysToDate(endDate) - GetNumberOfInvoicedDays();

            // The clamp stops a negative rent line when more days were invoiced than counted. The
            // rent item is still added when the result is 0.
            numberOfWorkDays = Math.Max(numberOfWorkDays, 0);

            var currentPartialInvoiceItems = new List<RentalInvoicingItem>()
            {
                new RentalInvoicingItem() {ItemType = RentalInvoicingItemTypes.Rent, Quantity = numberOfWorkDays}
            };

            // The provision item is billed only once across partial invoices.
            if (!this.ExistingInvoiceItems.Any(x => x.ItemType == RentalInvoicingItemTypes.Provision))
            {
                currentPartialInvoiceItems.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.Provision, Quantity = 1 });
            }

            // Partial invoices bill only transport to the location, and only the part beyond
            // quantities already invoiced: 3 with 1 already billed adds 2. Return transport and
            // fuel refill appear only in the final list.
            decimal transportCost = TransportToLocation.Quantity;
            decimal existingTransportCost = this.ExistingInvoiceItems.Where(x => x.ItemType == RentalInvoicingItemTypes.Transportation).Sum(x => x.Quantity);

            if (transportCost > existingTransportCost)
            {
                currentPartialInvoiceItems.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.Transportation, Quantity = transportCost - existingTransportCost });
            }

            decimal transportFlatRate = TransportToLocation.FlatRate;
            // Existing flat-rate items are totalled by Price rather than Quantity, because each
            // stores its amount in Price with quantity 1.
            decimal existingTransportFlatRate = this.ExistingInvoiceItems.Where(x => x.ItemType == RentalInvoicingItemTypes.TransportationFlatRate).Sum(x => x.Price) ?? 0;

            if (transportFlatRate > existingTransportFlatRate)
            {
                currentPartialInvoiceItems.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.TransportationFlatRate, Quantity = 1, Price = transportFlatRate - existingTransportFlatRate});
            }

            return currentPartialInvoiceItems;
        }
    }
}
