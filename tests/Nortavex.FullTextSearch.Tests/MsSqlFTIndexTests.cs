/*
 * Tests for the SQL Server full-text index: the translation of user search text into a CONTAINS
 * condition, the no-result case, and which key columns use local filtering or suppress TOP. The
 * translation method is private and is called through reflection on an index built with a null
 * argument.
 */
using System.Reflection;
using Xunit;

namespace Nortavex.FullTextSearch.Tests
{
    public class MsSqlFTIndexTests
    {
        // The search text is turned into the CONTAINS condition by the index's own translation
        // step (GetFulltextSearchSQL feeds it into the business object's query template, which
        // needs a logged-in portal).
        private static string Translate(string query)
        {
            // Looked up by name, so renaming TranslateSearchQuery makes GetMethod return null and
            // the Invoke call fail.
            var translate = typeof(MsSqlFTIndex).GetMethod("TranslateSearchQuery", BindingFlags.Instance | BindingFlags.NonPublic);
            return (string)translate.Invoke(new MsSqlFTIndex(null), new object[] { query });
        }

        /// <summary>
        /// Plain words are ANDed as inflectional forms; a trailing * keeps a word as a prefix term;
        /// a quoted phrase drops its inner quote and doubles the apostrophe; "1.5" gives the exact
        /// term OR its parts NEAR each other; "+41 44 123" becomes a NEAR chain; text with no
        /// usable word becomes 0=1.
        /// </summary>
        [Theory]
        [InlineData("invoice 2024", "(FORMSOF (INFLECTIONAL, \"invoice\")) AND (FORMSOF (INFLECTIONAL, \"2024\"))")]
        [InlineData("Mül* shop", "(\"Mül*\") AND (FORMSOF (INFLECTIONAL, \"shop\"))")]
        [InlineData("\"Peter's \"Shop\"", "\"Peter''s Shop\"")]
        [InlineData("1.5", "((\"1.5\") OR (\"1\" NEAR \"5\"))")]
        [InlineData("+41 44 123", "(\"+41\" NEAR \"44\" NEAR \"123\")")]
        [InlineData(" * ", "0=1")]
        public void TranslateSearchQuery_BuildsContainsCondition(string query, string condition)
        {
            Assert.Equal(condition, Translate(query));
        }

        [Fact]
        public void SearchWithNoValidWordFindsNoRows()
        {
            // The public method also returns 0=1 for such text, so a search with no valid word
            // matches no rows.
            Assert.Equal("0=1", new MsSqlFTIndex(null).GetFulltextSearchSQL(" * ", 1, "Account_ID"));
        }

        [Fact]
        public void LocalFilterAndSuppressTop_FollowTheKeyLists()
        {
            var index = new MsSqlFTIndex(null);

            // Stream_ID uses both the local filter and TOP suppression, ServerLog_ID only the
            // local filter, and Account_ID neither.
            Assert.True(index.UseLocalFilter("Stream_ID"));
            Assert.True(index.SuppressTop("Stream_ID"));
            Assert.True(index.UseLocalFilter("ServerLog_ID"));
            Assert.False(index.SuppressTop("ServerLog_ID"));
            Assert.False(index.UseLocalFilter("Account_ID"));
        }
    }
}
