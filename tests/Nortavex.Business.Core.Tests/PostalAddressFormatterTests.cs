/*
 * Formats postal addresses into lines joined by Environment.NewLine. The tests check company and
 * person lines, trimming of the street, the country line when asked for, a country-dependent order
 * of house number and city, and a post office box taking the street's place.
 */
using Nortavex.Business.Common;
using Xunit;

namespace Nortavex.Business.Core.Tests
{
    public class PostalAddressFormatterTests
    {
        private readonly PostalAddressFormatter formatter = new PostalAddressFormatter();

        [Fact]
        public void FormatsSwissCompanyAddressWithCountry()
        {
            var address = new PostalAddress
            {
                Recipient = new PostalRecipient { Company = "Muster AG", Salutation = "Herr", FirstName = "Hans", LastName = "Muster" },
                Street = " Bahnhofstrasse ",
                HouseNumber = "12",
                PostalCode = "8001",
                City = "Zürich",
                CountryCode = "CH",
                CountryName = "Schweiz",
            };

            // The street's spaces are trimmed, and true adds the country name as the last line.
            // Replace builds the expected text with the platform's newline.
            Assert.Equal("Muster AG\r\nHerr Hans Muster\r\nBahnhofstrasse 12\r\n8001 Zürich\r\nSchweiz".Replace("\r\n", System.Environment.NewLine),
                formatter.Format(address, true));
        }

        [Fact]
        public void PutsHouseNumberAndCityFirstWhereTheCountryDoes()
        {
            var address = new PostalAddress { Street = "Main Street", HouseNumber = "5", PostalCode = "10001", City = "New York", CountryCode = "US" };

            // For US the house number goes before the street and the postal code after the city.
            // With false no country line is written.
            Assert.Equal("5 Main Street" + System.Environment.NewLine + "New York 10001", formatter.Format(address, false));
        }

        [Fact]
        public void PostOfficeBoxReplacesStreet()
        {
            var address = new PostalAddress { Street = "Hauptgasse", HouseNumber = "1", POBox = "Postfach 44", POBoxPostalCode = "3001", PostalCode = "3011", City = "Bern" };

            // The box line replaces street and house number, and its postal code 3001 replaces the
            // address's 3011.
            Assert.Equal("Postfach 44" + System.Environment.NewLine + "3001 Bern", formatter.Format(address, false));
        }
    }
}
