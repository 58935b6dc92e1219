/*
 * Checks the ISR helpers, which build a 27-digit reference from a customer number, a type digit
 * and a document id, and read the id back. They also assemble the short and long code lines and
 * check the code lines part by part, naming the first bad check digit or a format error. Further
 * helpers pad references and format member codes. A valid code line checks to an empty string, and
 * a bad one to an error code.
 */
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;
using Xunit;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation.Tests
{
    public class IsrFormatHelperTests
    {
        [Theory]
        [InlineData(4711L)]
        [InlineData(-42L)]
        public void IsrReferenceCarriesTheDocumentIdBack(long documentId)
        {
            // The reference starts with the customer number and the type digit padded to four,
            // "1234560001", and then carries the document id, negative ids included.
            var reference = IsrFormatHelper.GetIsrCode("123456", "1", documentId);

            Assert.Equal(27, reference.Length);
            Assert.StartsWith("1234560001", reference);
            Assert.True(new IsrValidator().IsCorrectReference(reference));
            // Decoding the id from the reference must give the original id back, which is what
            // ties a payment to its document.
            Assert.True(IsrFormatHelper.GetDocumentIdFromIsrReferenceNumber(reference, out var id));
            Assert.Equal(documentId, id);
        }

        [Fact]
        public void ShortCodeLineGroupsTheReference()
        {
            // The 27 digits are grouped from the right in fives, leaving a two-digit group in
            // front.
            Assert.Equal(
                "12 34560 00100 00000 00004 71111",
                IsrFormatHelper.GetIsrCodeLineShort("123456", "1", 4711));
        }

        [Fact]
        public void LongCodeLineCarriesAmountReferenceAndAccount()
        {
            // With amount 3949.75 and document id 42, the line is "01", the amount in cents padded
            // to ten digits "0000394975", check digit 3 and ">". Then come the 27-digit reference,
            // "+ ", the nine-digit account and a final ">".
            var codeLine = IsrFormatHelper.GetIsrCodeLineLong("123456", "010001628", "1", 3949.75M, 42, 0);

            Assert.Equal("0100003949753>123456000100000000000004219+ 010001628>", codeLine);
            Assert.Equal("", IsrFormatHelper.CheckIsrCodeLine(codeLine));
            Assert.Equal("123456000100000000000004219", IsrFormatHelper.GetIsrReferenceNumber(codeLine));
            // "010001628" becomes "01-162-8": the first two digits, the middle without leading
            // zeros and the check digit.
            Assert.Equal("01-162-8", IsrFormatHelper.GetIsrAccountNumber(codeLine));
            // With 30 as the last argument, the line opens with "042>" instead of an amount block.
            Assert.StartsWith("042>", IsrFormatHelper.GetIsrCodeLineLong("123456", "010001628", "1", 3949.75M, 42, 30));
        }

        [Theory]
        [InlineData("0100003949754>123456000100000000000004219+ 010001628>", "ErrorCheckDigitAmount")]
        [InlineData("0100003949753>123456000100000000000004218+ 010001628>", "ErrorCheckDigitReference")]
        [InlineData("0100003949753>123456000100000000000004219+ 010001627>", "ErrorCheckDigitAccount")]
        [InlineData("0100003949753>123456000100000000000004219 010001628>", "ErrorFormat")]
        public void CheckCodeLineNamesTheWrongPart(string codeLine, string expected)
        {
            // Each failing row breaks exactly one part: the amount, reference or account check
            // digit, or the "+" separator, whose loss is a format error.
            Assert.Equal(expected, IsrFormatHelper.CheckIsrCodeLine(codeLine));
        }

        [Fact]
        public void FiveDigitAccountCodeLineHasMod11CheckDigits()
        {
            // A five-digit account yields a code line of a different layout, starting with "<" and
            // using mod-11 check digits.
            var codeLine = IsrFormatHelper.GetIsrCodeLine("12347", 100M, "1234567890", "CHF");

            Assert.StartsWith("<", codeLine);
            Assert.Equal("", IsrFormatHelper.CheckIsrCodeLine(codeLine));
            // Changing one digit after "> " breaks a mod-11 check, reported as ErrorCheckDigit.
            Assert.Equal("ErrorCheckDigit", IsrFormatHelper.CheckIsrCodeLine(codeLine.Replace("> 0000", "> 0001")));
        }

        [Theory]
        [InlineData("21 00000 00003 13947 14300 09017", "210000000003139471430009017")]
        [InlineData("4711", "000000000004711")]
        [InlineData("", "000000000000000")]
        public void FormatIsrReferenceNumberPadsTo15Or27Digits(string reference, string expected)
        {
            // Spaces are removed, and a number is left-padded with zeros to 15 digits unless it is
            // 27 long; an empty reference becomes fifteen zeros.
            Assert.Equal(expected, IsrFormatHelper.FormatIsrReferenceNumber(reference));
        }

        [Theory]
        [InlineData("010001628", "01-162-8")]
        [InlineData("0100", "******")]
        public void MemberCodeIsWrittenWithDashes(string isrCode, string expected)
        {
            // A code too short to split is shown masked as "******".
            Assert.Equal(expected, IsrFormatHelper.GetIsrMemberCodeFormatted(isrCode));
        }
    }
}
