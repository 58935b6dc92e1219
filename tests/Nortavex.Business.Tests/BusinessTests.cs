/*
 * Tests several services resolved from the container after the constructor joins the portal: tax
 * amounts, the lines of a Swiss QR-bill payload, per-day rental invoicing, and the availability of
 * mobile module licences from a stub loader.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.License;
using Nortavex.Business.Licensing;
using Nortavex.Business.QRCode.Invoice;
using Nortavex.Business.Sales.Rental;
using Nortavex.Business.Taxes;
using Xunit;

namespace Nortavex.Business.Tests
{
    public class BusinessTests
    {
        public BusinessTests()
        {
            // xUnit runs the constructor before every test, so the portal is joined before each
            // service lookup. The returned portal is not kept.
            Program.Join();
        }

        [Fact]
        public void TaxOnNetAndInGrossAmountAreRoundedToCents()
        {
            var calculator = ContainerFactory.GetItem<ITaxCalculator>();

            // 8.1 % of a net 100 is 8.10.
            Assert.Equal(8.10m, calculator.GetTaxNetByPercent(8.1m, 100m));
            // A gross 108.10 holds 108.10 × 8.1 / 108.1 = 8.10 of tax.
            Assert.Equal(8.10m, calculator.GetTaxGrossByPercent(8.1m, 108.10m));
            // With 0 as the first argument the tax comes out as 0.
            Assert.Equal(0m, calculator.GetTaxNet(0, 100m));
        }

        [Fact]
        public void QrBillPayloadOfAnInvoiceHasHeaderCreditorAmountReferenceAndTrailer()
        {
            var creditor = new AccountInfo { Name = "Robert Schneider AG" };
            creditor.PostalAddress.Street = "Rue du Lac";
            creditor.PostalAddress.HouseNumber = "1268";
            creditor.PostalAddress.PostalCode = "2501";
            creditor.PostalAddress.City = "Biel";
            creditor.PostalAddress.CountryCode = "CH";
            var invoice = new InvoiceInfo
            {
                Iban = "CH4431999123000889012",
                Creditor = creditor,
                Amount = new AmountInfo { Value = 1949.75m, CurrencyCode = "CHF" },
                Reference = new PaymentReferenceInfo { IsCreditor = false, Number = "210000000003139471430009017" },
                Message = "Order of 15 June",
            };

            // ToList fixes the payload lines, so they can be read by position.
            var lines = ContainerFactory.GetItem<IInvoiceQRCodeConverter>().To(invoice).ToList();

            // The header (SPC, version 0200, coding 1), then the IBAN, then the creditor as a
            // structured address ("S"): name, street, house number, postal code, city, country.
            Assert.Equal(new[] { "SPC", "0200", "1", "CH4431999123000889012", "S", "Robert Schneider AG", "Rue du Lac", "1268", "2501", "Biel", "CH" },
                lines.Take(11));
            // The seven lines after the creditor are left for the ultimate creditor, so the amount
            // is at position 18, written with a point, followed by the currency.
            Assert.Equal(new[] { "1949.75", "CHF" }, lines.Skip(18).Take(2));
            // Seven debtor lines come next. Then QRR marks the 27-digit QR reference, followed by
            // the message, and EPD ends the payload.
            Assert.Equal(new[] { "QRR", "210000000003139471430009017", "Order of 15 June", "EPD" }, lines.Skip(27).Take(4));

            invoice.Amount.CurrencyCode = "USD";
            // USD is refused. ToList enumerates the result, so the exception is raised inside the
            // lambda even if To yields lazily.
            Assert.Throws<ArgumentOutOfRangeException>(() => ContainerFactory.GetItem<IInvoiceQRCodeConverter>().To(invoice).ToList());
        }

        [Fact]
        public void RentalPerDayBillsTheWorkDaysOfThePeriodLessPauseDaysAndTheTransportFlatRate()
        {
            // As RentalNote.GetInvoicingStrategy builds it for a rent type named PerDayInvoicingStrategy.
            var strategy = new PerDayInvoicingStrategy(ContainerFactory.GetItem<ITimeService>(), null)
            {
                // Monday 2 March to Friday 13 March 2026: ten work days.
                RentalInterval = new DateTimeInterval(new DateTime(2026, 3, 2, 8, 0, 0), new DateTime(2026, 3, 13, 17, 0, 0)),
                // Paused from Tuesday 10:00 to Thursday 00:00: only Wednesday is a whole day.
                PauseIntervals = new[] { new DateTimeInterval(new DateTime(2026, 3, 3, 10, 0, 0), new DateTime(2026, 3, 5)) },
                TransportToLocation = new AdditionalCosts(0m, 120m),
            };

            // The items are built from the rental interval, the pauses and the transport costs set
            // above.
            var items = strategy.GetInvoiceItems();

            // Ten work days minus one fully paused Wednesday gives 9. Tuesday is paused only from
            // 10:00 and counts in full.
            Assert.Equal(9m, items.Single(x => x.ItemType == RentalInvoicingItemTypes.Rent).Quantity);
            Assert.Equal(1m, items.Single(x => x.ItemType == RentalInvoicingItemTypes.Provision).Quantity);
            var flatRate = items.Single(x => x.ItemType == RentalInvoicingItemTypes.TransportationFlatRate);
            // The flat rate is taken from the second AdditionalCosts value.
            Assert.Equal(120m, flatRate.Price);
            // No Transportation item is billed next to the flat rate.
            Assert.DoesNotContain(items, x => x.ItemType == RentalInvoicingItemTypes.Transportation);
        }

        [Fact]
        public void MobileModuleLicenceIsRefusedWithoutCalsAndWhenAllAreTaken()
        {
            int warehouse = MobileClientVersionService.ModuleWarehouse;

            // A module whose maximum CAL count is 0 is reported as not licensed.
            var unlicensed = new LicenseMobileModuleService(new Loader(new Dictionary<int, int> { [warehouse] = 0 }));
            Assert.Equal(CalAvailability.ModuleNotLicensed, unlicensed.GetCalAvailability(1, warehouse));

            // One CAL, already registered by user 2 for the warehouse client. User 1 asks, so
            // every licence is in use.
            var oneCal = new Loader(new Dictionary<int, int> { [warehouse] = 1 },
                new MobileApplicationRegistration { UserId = 2, ApplicationCode = MobileClientVersionService.ClientCodeWarehouse });
            Assert.Equal(CalAvailability.AllModuleLicensesInUse, new LicenseMobileModuleService(oneCal).GetCalAvailability(1, warehouse));
        }

        /// <summary>
        /// A stub loader that returns exactly the CAL counts and registrations it is given.
        /// </summary>
        private class Loader : ILicenseMobileModuleDataLoader
        {
            private readonly Dictionary<int, int> maxCals;
            private readonly MobileApplicationRegistration[] registrations;

            public Loader(Dictionary<int, int> maxCals, params MobileApplicationRegistration[] registrations)
            {
                this.maxCals = maxCals;
                this.registrations = registrations;
            }

            public Dictionary<int, int> GetMaxCals() => maxCals;

            public IEnumerable<MobileApplicationRegistration> LoadMobileApplicationRegistrations() => registrations;
        }
    }
}
