/*
 * Checks the Google Maps directions link that GetGoogleMapsUri builds from PostalAddress values.
 * Origin, destination and waypoints each appear only when given. Each address is written with a
 * leading space and encoded with + for spaces, and waypoints are joined by an encoded pipe.
 */
using System;
using System.Linq;
using Nortavex.Business.Common;
using Nortavex.Connectivity.Google.Maps;
using Xunit;

namespace Nortavex.Connectivity.Google.Tests
{
    public class GoogleMapsRouteProviderTests
    {
        [Fact]
        public void RouteLinkCarriesStartDestinationAndWaypoints()
        {
            var provider = new GoogleMapsRouteProvider();

            string uri = provider.GetGoogleMapsUri(Address("Main St", "Bern"), Address("Lake Rd", "Thun"), new[] { Address("A St", "Biel"), Address("B St", "Olten") });

            // Each address starts with a space, which becomes a leading +, and waypoints are
            // separated by %7c, the lower-case encoding of |.
            Assert.Equal("https://www.google.com/maps/dir/?api=1"
                + "&origin=+Main+St+1+Bern+CH&destination=+Lake+Rd+1+Thun+CH"
                + "&waypoints=+A+St+1+Biel+CH%7c+B+St+1+Olten+CH", uri);
        }

        [Fact]
        public void MissingPartsAreLeftOut()
        {
            Assert.Equal("https://www.google.com/maps/dir/?api=1", new GoogleMapsRouteProvider().GetGoogleMapsUri(null, null, null));
            Assert.Equal("https://www.google.com/maps/dir/?api=1&destination=+Lake+Rd+1+Thun+CH", new GoogleMapsRouteProvider().GetGoogleMapsUri(null, Address("Lake Rd", "Thun"), new PostalAddress[0]));
        }

        [Fact]
        public void MoreThanNineWaypointsAreRefused()
        {
            var waypoints = Enumerable.Range(1, 10).Select(i => Address("Street " + i, "Bern")).ToList();

            Assert.Throws<ArgumentException>(() => new GoogleMapsRouteProvider().GetGoogleMapsUri(null, null, waypoints));
        }

        private static PostalAddress Address(string street, string city)
        {
            return new PostalAddress { Street = street, HouseNumber = "1", City = city, CountryName = "CH" };
        }
    }
}
