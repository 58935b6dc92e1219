/*
 * Holds the name and postal address of a party on an invoice, with IsEmpty telling whether any of
 * the checked fields is filled.
 */
using Nortavex.Business.Common;

namespace Nortavex.Business.QRCode.Invoice
{
    public class AccountInfo
    {
        private string name;
        private PostalAddress postalAddress;

        public string Name
        {
            get
            {
                return name;
            }
            set
            {
                name = value;
            }
        }

        public PostalAddress PostalAddress
        {
            get
            {
                return postalAddress;
            }
            set
            {
                postalAddress = value;
            }
        }

        public AccountInfo()
        {
            // Starts with an empty PostalAddress so IsEmpty can read its fields; assigning null to
            // PostalAddress makes IsEmpty throw.
            postalAddress = new PostalAddress();
        }

        public bool IsEmpty
        {
            get
            {
                // CountryName is not checked, so an account with only a country set counts as
                // empty.
                return string.IsNullOrEmpty(name) && string.IsNullOrEmpty(PostalAddress.Street) &&
                    string.IsNullOrEmpty(PostalAddress.HouseNumber) && string.IsNullOrEmpty(PostalAddress.City) &&
                    string.IsNullOrEmpty(PostalAddress.PostalCode);
            }
        }
    }
}
