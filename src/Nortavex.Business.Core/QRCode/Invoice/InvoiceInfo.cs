/*
 * Holds the data for one invoice payment code: IBAN, creditor and ultimate creditor, amount,
 * ultimate debtor, reference and four free-text fields. The text fields normalize on assignment
 * through extension methods from Nortavex.Utils, so their getters return the normalized text
 * rather than what was assigned. The other properties are stored as given.
 */
using Nortavex.Utils;

namespace Nortavex.Business.QRCode.Invoice
{
    public class InvoiceInfo
    {
        private string message;
        private string information;
        private string firstParameter;
        private string secondParameter;

        public string Iban
        {
            get;
            set;
        }

        public AccountInfo Creditor
        {
            get;
            set;
        }

        public AccountInfo UltimateCreditor
        {
            get;
            set;
        }

        public AmountInfo Amount
        {
            get;
            set;
        }

        public AccountInfo UltimateDebtor
        {
            get;
            set;
        }

        public PaymentReferenceInfo Reference
        {
            get;
            set;
        }

        public string Message
        {
            get
            {
                return message;
            }
            set
            {
                // Applies ReplaceDiacritics, ToISO8859_1, RemoveControlChars(true) and
                // TruncateTo(100, false) in that order; Information, FirstParameter and
                // SecondParameter use the same chain.
                message = ((((value.ReplaceDiacritics()).ToISO8859_1()).RemoveControlChars(true)).TruncateTo(100, false));
            }
        }

        public string Information
        {
            get
            {
                return information;
            }
            set
            {
                information = (value.ReplaceDiacritics()).ToISO8859_1().RemoveControlChars(true).TruncateTo(100, false);
            }
        }

        public string FirstParameter
        {
            get
            {
                return firstParameter;
            }
            set
            {
                firstParameter = (value.ReplaceDiacritics()).ToISO8859_1().RemoveControlChars(true).TruncateTo(100, false);
            }
        }

        public string SecondParameter
        {
            get
            {
                return secondParameter;
            }
            set
            {
                secondParameter = (value.ReplaceDiacritics()).ToISO8859_1().RemoveControlChars(true).TruncateTo(100, false);
            }
        }
    }
}
