/*
 * Holds the payee's account, bank address, reference and delivery flags on top of AccountInfo.
 * GetPaymentExternalCode maps the bank's country to a fixed five-letter code.
 */
namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    public class CreditorInfo : AccountInfo
    {
        public string PostalAccountNumber { get; set; }

        public string BankIdentifierCode { get; set; }

        public string BankCountryCode { get; set; }

        public string BankCountryName { get; set; }

        public string BankPostalCode { get; set; }

        public string BankName { get; set; }

        public string BankCity { get; set; }

        public string BankStreet { get; set; }

        public string BankBuildingNumber { get; set; }

        public string ReferenceNumber { get; set; }

        public bool IsPersonalDelivery { get; set; }

        public bool IsQR { get; set; }

        public string GetPaymentExternalCode()
        {
            // Matching is exact and case-sensitive, so "GB" yields "GBDSC" while "gb", "FR" or any
            // unlisted country falls through.
            switch (BankCountryCode)
            {
                case "AU": return "AUBSB";
                case "AT": return "ATBLZ";
                case "CA": return "CACPA";
                case "CH": return "CHBCC";
                case "CN": return "CNAPS";
                case "DE": return "DEBLZ";
                case "ES": return "ESNCC";
                case "GB": return "GBDSC";
                case "GR": return "GRBIC";
                case "HK": return "HKNCC";
                case "IE": return "IENCC";
                case "IN": return "INFSC";
                case "IT": return "ITNCC";
                case "JP": return "JPZGN";
                case "NZ": return "NZNCC";
                case "PL": return "PLKNR";
                case "PT": return "PTNCC";
                case "RU": return "RUCBC";
                case "SE": return "SESBA";
                case "SG": return "SGIBG";
                case "TH": return "THCBC";
                case "TW": return "TWNCC";
                case "US": return "USABA";
                case "ZA": return "ZANCC";
            }

            // Also reached when BankCountryCode is null, because a switch on a null string matches
            // no case, so callers must handle a null result.
            return null;
        }
    }
}
