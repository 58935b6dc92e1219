/*
 * Checks the IBAN validator's three entry points: plain IBAN format and check digits, QR-IBAN, and
 * non-QR-IBAN. Each failure surfaces as an IbanException whose Code names the rule broken.
 */
using System;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;
using Xunit;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Tests
{
    public class IbanValidatorTests
    {
        /// <summary>
        /// Returns the thrown exception so the tests can inspect its Code, Value and QRIID.
        /// </summary>
        private static IbanException Error(Action validate)
        {
            return Assert.Throws<IbanException>(validate);
        }

        [Fact]
        public void ChecksFormatAndMod97()
        {
            var validator = new IbanValidator();
            validator.ValidateIban("DE89370400440532013000");
            validator.ValidateIban("GB29NWBK60161331926819");

            // This IBAN differs from the first valid one only in its check digits, so the mod-97
            // check fails while the format passes.
            Assert.Equal("ErrorIbanCheckDigit", Error(() => validator.ValidateIban("DE88370400440532013000")).Code);
            // Spaces and lowercase letters are both rejected as format errors, not normalized.
            Assert.Equal("ErrorIbanFormat", Error(() => validator.ValidateIban("CH93 0076 2011 6238 5295 7")).Code);
            Assert.Equal("ErrorIbanFormat", Error(() => validator.ValidateIban("ch9300762011623852957")).Code);
        }

        [Fact]
        public void QrIbanNeedsSwissOrLiechtensteinAccountInQrIidRange()
        {
            var validator = new IbanValidator();
            // The QR-IID is the five digits after the check digits; here "31999" counts as a
            // QR-IBAN.
            validator.ValidateQRIban("CH4431999123000889012");

            // A German IBAN fails on its country before any range check, and the exception carries
            // the rejected IBAN as Value.
            var country = Error(() => validator.ValidateQRIban("DE89370400440532013000"));
            Assert.Equal("ErrorQRIbanCountryCode", country.Code);
            Assert.Equal("DE89370400440532013000", country.Value);

            // "00762" parses to 762, outside the QR range, and is reported as the QRIID.
            var range = Error(() => validator.ValidateQRIban("CH9300762011623852957"));
            Assert.Equal("ErrorQRIIDRange", range.Code);
            Assert.Equal(762, range.QRIID);
        }

        [Fact]
        public void NonQrIbanRefusesOnlyQrIbans()
        {
            var validator = new IbanValidator();
            validator.ValidateNonQRIban("CH9300762011623852957");
            validator.ValidateNonQRIban("DE89370400440532013000");

            // The non-QR check accepts ordinary Swiss and foreign IBANs and rejects only an IBAN
            // whose IID, 31999 here, lies in the QR range.
            var error = Error(() => validator.ValidateNonQRIban("CH4431999123000889012"));
            Assert.Equal("ErrorNonQRIIDRange", error.Code);
            Assert.Equal(31999, error.QRIID);
        }
    }
}
