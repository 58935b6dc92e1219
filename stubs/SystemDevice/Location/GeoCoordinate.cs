// Stand-in for System.Device.Location.GeoCoordinate (Mono has no System.Device): a position on
// the earth by latitude and longitude in degrees.
using System;

namespace System.Device.Location
{
	public class GeoCoordinate
	{
		public GeoCoordinate(double latitude, double longitude)
		{
			if (double.IsNaN(latitude) || latitude < -90.0 || latitude > 90.0)
				throw new ArgumentOutOfRangeException(nameof(latitude), "Latitude must be between -90 and 90 degrees.");
			if (double.IsNaN(longitude) || longitude < -180.0 || longitude > 180.0)
				throw new ArgumentOutOfRangeException(nameof(longitude), "Longitude must be between -180 and 180 degrees.");
			Latitude = latitude;
			Longitude = longitude;
		}

		public double Latitude { get; }

		public double Longitude { get; }
	}
}
