using System;
using System.Dynamic;
using Nortavex;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    /// <summary>
    /// Postal address whose effective parts prefer P.O. box data over street data. Every string
    /// setter trims its value and keeps null as null.
    /// </summary>
    public class PostalAddress
    {
        private string houseNumber;
        private string street;
        private string city;
        private string postalCode;
        private string pOBox;
        private string poBoxZip;
        private string poBoxCity;
        public PostalAddress()
        {
        }

        /// <summary>
        /// Copy constructor; the source and its Recipient must not be null.
        /// </summary>
        public PostalAddress(PostalAddress postalAddress)
        {
            houseNumber = postalAddress.houseNumber;

            street = postalAddress.street;

            city = postalAddress.city;

            postalCode = postalAddress.postalCode;

            // Goes through the setter, which trims again; the other fields are copied as stored.
            POBox = postalAddress.POBox;


            poBoxCity = postalAddress.poBoxCity;

            poBoxZip = postalAddress.poBoxZip;

            CountryName = postalAddress.CountryName;

            CountryCode = postalAddress.CountryCode;

            // Gives the copy its own recipient object rather than sharing the source's.
            Recipient = new PostalRecipient(postalAddress.Recipient);
        }

        /// <summary>
        /// Gets and sets the street of the postal address.
        /// </summary>
        public String Street
        {
            get
            {
                return street;
            }
            set
            {
                street = value?.Trim();
            }
        }

        /// <summary>
        /// Gets and sets the house number of the postal address.
        /// </summary>
        public String HouseNumber
        {
            get
            {
                return houseNumber;
            }
            set
            {
                houseNumber = value?.Trim();
            }
        }

        /// <summary>
        /// Gets and sets the city.
        /// </summary>
        public String City
        {
            get
            {
                return city;
            }
            set
            {
                city = value?.Trim();
            }
        }

        /// <summary>
        /// Gets and sets the ZIP code.
        /// </summary>
        public string PostalCode
        {
            get
            {
                return postalCode;
            }
            set
            {
                postalCode = value?.Trim();
            }
        }

        /// <summary>
        /// Gets and sets the POBox.
        /// </summary>
        public String POBox
        {
            get
            {
                return pOBox;
            }
            set
            {
                pOBox = value?.Trim();
            }
        }

        /// <summary>
        /// Gets and sets the POBox ZIP Code.
        /// </summary>
        public String POBoxPostalCode
        {
            get
            {
                return poBoxZip;
            }
            set
            {
                poBoxZip = value?.Trim();
            }
        }

        /// <summary>
        /// Gets and sets the POBox city.
        /// </summary>
        public String POBoxCity
        {
            get
            {
                return poBoxCity;
            }
            set
            {
                poBoxCity = value?.Trim();
            }
        }

        public string CountryName
        { get; set; }

        public string CountryCode
        { get; set; }

        public PostalRecipient Recipient
        { get; set; }

        /// <summary>
        /// Retrieves the postal code of the address - the POBox ZIP if it exists, otherwise the normal ZIP
        /// </summary>
        public string EffectivePostalCode
        {
            get
            {
                // An empty or null P.O. box ZIP falls back to the street ZIP, even when a P.O. box
                // is set.
                if (!string.IsNullOrEmpty(POBoxPostalCode))
                    return POBoxPostalCode;
                return PostalCode;
            }
        }

        /// <summary>
        /// Retrieves the city of the address - the POBox city if it exists, otherwise the normal city
        /// </summary>
        public string EffectiveCity
        {
            get
            {
                // Chosen independently of POBox, so a P.O. box city can pair with a street
                // address.
                if (!string.IsNullOrEmpty(POBoxCity))
                    return POBoxCity;
                return City;
            }
        }

        /// <summary>
        /// Retrieves the street of the address - the POBox if it exists, otherwise the normal street
        /// </summary>
        public string EffectiveStreet
        {
            get
            {
                // A P.O. box value takes the street slot, e.g. "PO 12" replaces "Main St".
                if (!string.IsNullOrEmpty(POBox))
                    return POBox;
                return Street;
            }
        }

        /// <summary>
        /// Retrieves the house number of the address - no house number where POBox is present; the normal house number otherwise
        /// </summary>
        public string EffectiveHouseNumber
        {
            get
            {
                // Returns empty, not null, when a P.O. box is set, so callers can tell it apart
                // from a missing house number.
                if (!string.IsNullOrEmpty(POBox))
                    return string.Empty;
                return HouseNumber;
            }
        }

        public override string ToString()
        {
            // Uses the plain street fields, not the effective P.O. box values; null parts leave
            // extra spaces.
            return $"{Recipient} {Street} {HouseNumber} {City} {CountryName}";
        }
    } //end of class address
}
