using Nortavex.Utils;
using Xunit;

namespace Nortavex.Foundation.Tests
{
    public class ProgressAndTextTests
    {
        [Fact]
        public void ProgressIsTheFractionDoneAndCarriesItsText()
        {
            var args = new ProgressEventArgs(3, 4, "Importing orders...");

            Assert.Equal(0.75, args.Percent);
            Assert.Equal("Importing orders...", args.LocalizableMessage.Text);
            Assert.Equal(0d, new ProgressEventArgs(0, 0).Percent);
            Assert.Null(new ProgressEventArgs(1, 2, string.Empty).LocalizableMessage);
        }

        [Theory]
        [InlineData("Offer 12/2026: \"final\"?", "Offer 12_2026_ _final__")]
        [InlineData("con.txt", "con_.txt")]
        public void FileNamesLoseWhatWindowsForbids(string name, string expected)
        {
            Assert.Equal(expected, name.ValidateFileName());
        }

        [Fact]
        public void TextLosesUnpairedSurrogates()
        {
            Assert.Equal("ab\U0001F600c", ("a\uD800b\U0001F600c\uDC00").RemoveInvalidUtf8Chars());
        }
    }
}
