namespace Nortavex.Connectivity.eBilling.Interfaces
{
    /// <summary>
    /// Postal address of a party of an electronic invoice.
    /// </summary>
    public class EbillingDataAddress
    {
        public string AddressLineOne { get; set; }

        public string AddressLineTwo { get; set; }

        public string PostalCode { get; set; }

        public string City { get; set; }

        /// <summary>ISO 3166 two-letter country code.</summary>
        public string CountryCode { get; set; }
    }
}
