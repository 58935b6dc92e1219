/*
 * Builds the invoice lines for hourly rental billing from the rental period, transport legs, fuel
 * and earlier invoice items held by the base strategy. GetInvoiceItems gives the final invoice:
 * rent, a provision item, then transport, flat rate and fuel. GetPartialInvoiceItems bills up to
 * the last day of the previous month and adds only what earlier invoices have not yet covered.
 * MinimumHoursPerDay and ReportedHours are read when either method runs, so they must be set
 * first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.ResourceDisposition;
using Nortavex.Utils;

namespace Nortavex.Business.Sales.Rental
{
    public class PerOperationHourInvoicingStrategy : RentalInvoicingStrategy, IRentalInvoicingStrategy
    {
        public PerOperationHourInvoicingStrategy(ITimeService timeService, IEmployeeCalendarInfo employeeCalendar)
            : base(timeService, employeeCalendar)
        { }

        /// <summary>
        /// Guaranteed hours per working day, used by both invoices; at 0 the final invoice bills
        /// only ReportedHours and the partial rent quantity is 0.
        /// </summary>
        public decimal MinimumHoursPerDay { get; set; }

        /// <summary>
        /// Read only by the final invoice; partial invoices ignore it.
        /// </summary>
        public decimal ReportedHours { get; set; }

        public IReadOnlyList<RentalInvoicingItem> GetInvoiceItems()
        {
            // Bills the greater of the guaranteed minimum and the reported hours, e.g. 10 days at
            // 8 hours gives 80, and 95 reported gives 95.
            decimal quantity = Math.Max(GetNumberOfWorkDaysToDate(RentalInterval.End) * MinimumHoursPerDay, ReportedHours);

            // Rent and provision are always added, even when the rent quantity comes out as 0.
            List<RentalInvoicingItem> ret = new List<RentalInvoicingItem>()
            {
                new RentalInvoicingItem() {ItemType = RentalInvoicingItemTypes.Rent, Quantity = quantity},
                new RentalInvoicingItem() {ItemType = RentalInvoicingItemTypes.Provision, Quantity = 1 },
            };

            // Outbound and return legs are billed together as one quantity line, which is skipped
            // when both are 0.
            decimal transportCost = TransportToLocation.Quantity + TransportFromLocation.Quantity;

            if (transportCost > 0)
            {
                ret.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.Transportation, Quantity = transportCost });
            }

            // Both legs' flat rates become one item with quantity 1, e.g. 50 and 30 give a single
            // price of 80.
            decimal transportFlatRate = TransportToLocation.FlatRate + TransportFromLocation.FlatRate;
            if (transportFlatRate > 0)
            {
                ret.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.TransportationFlatRate, Quantity = 1, Price = transportFlatRate});
            }

            // A fuel line appears only for a positive refill quantity.
            if (FuelRefillQuantity > 0)
            {
                ret.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.FuelRefill, Quantity = FuelRefillQuantity });
            }

            return ret;
        }

        public IReadOnlyList<RentalInvoicingItem> GetPartialInvoiceItems()
        {
            DateTime firstDayOfMonth = timeService.Today.FirstDayOfMonth();
            // Run on 1 April, the end date is 31 March.
            DateTime endDate = firstDayOfMonth.AddDays(-1);
            // Partial invoices use only the minimum hours per uninvoiced working day, not the
            // reported hours; 5 days at 8 hours gives 40.
            decimal quantity = Math.Max(GetNumberOfWorkDaysToDate(endDate) - GetNumberOfInvoicedDays(), 0) * MinimumHoursPerDay;

            var currentPartialInvoiceItems = new List<RentalInvoicingItem>()
            {
                new RentalInvoicingItem() {ItemType = RentalInvoicingItemTypes.Rent, Quantity = quantity}
            };

            // Any earlier provision item, from any invoice, suppresses a new one.
            if (!this.ExistingInvoiceItems.Any(x => x.ItemType == RentalInvoicingItemTypes.Provision))
            {
                currentPartialInvoiceItems.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.Provision, Quantity = 1 });
            }

            // Outbound transport only, less what earlier partial invoices already billed.
            decimal transportCost = TransportToLocation.Quantity;
            decimal existingTransportCost = this.ExistingInvoiceItems.Where(x => x.ItemType == RentalInvoicingItemTypes.Transportation).Sum(x => x.Quantity);

            // If earlier invoices already reach or exceed the planned quantity, no transport line
            // is added.
            if (transportCost > existingTransportCost)
            {
                currentPartialInvoiceItems.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.Transportation, Quantity = transportCost - existingTransportCost });
            }

            decimal transportFlatRate = TransportToLocation.FlatRate;
            // A null sum of earlier flat-rate prices counts as 0.
            decimal existingTransportFlatRate = this.ExistingInvoiceItems.Where(x => x.ItemType == RentalInvoicingItemTypes.TransportationFlatRate).Sum(x => x.Price) ?? 0;

            // Only the unbilled remainder is priced, e.g. 100 planned less 60 invoiced gives 40.
            if (transportFlatRate > existingTransportFlatRate)
            {
                currentPartialInvoiceItems.Add(new RentalInvoicingItem() { ItemType = RentalInvoicingItemTypes.TransportationFlatRate, Quantity = 1, Price = transportFlatRate - existingTransportFlatRate});
            }

            return currentPartialInvoiceItems;
        }
    }
}
