/*
 * Builds a Google Maps directions URL from postal addresses. It adds origin, destination and
 * waypoints only for the values given, and URL-encodes each address's ToString text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Nortavex.Business.Common;
using System.Web;

namespace Nortavex.Connectivity.Google.Maps
{
  public class GoogleMapsRouteProvider
  {
    ///https://developers.google.com/maps/documentation/urls/guide#directions-action

    public string StartingPoint;
    public string DestinationPoint;
    public List<string> WayPoints;

    public string GetGoogleMapsUri(PostalAddress startingPointAddress, PostalAddress destinationPointAddress, IEnumerable<PostalAddress> waypointAddresses)
    {
      StringBuilder urlk = new StringBuilder();
      urlk.Append("https://www.google.com/maps/dir/?api=1");

      if (startingPointAddress != null)
      {
        urlk.Append("&origin=").Append(HttpUtility.UrlEncode(startingPointAddress.ToString()));
      }

      if (destinationPointAddress != null)
      {
        urlk.Append("&destination=").Append(HttpUtility.UrlEncode(destinationPointAddress.ToString()));
      }

      if (waypointAddresses != null && waypointAddresses.Any())
      {
        // More than nine waypoints throws before anything is appended, and an empty sequence adds
        // no waypoints parameter.
        if (waypointAddresses.Count() > 9)
        {
          throw new ArgumentException("Maximum of nine waypoints supported");
        }
        // The addresses are joined with a pipe before encoding, so the pipe is encoded too; for
        // example, addresses A and B become A%7cB.
        urlk.Append("&waypoints=").Append(HttpUtility.UrlEncode(String.Join("|", waypointAddresses)));
      }

      return urlk.ToString();
    }
  }
}
