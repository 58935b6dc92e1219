/*
 * Exercises the connector settings reader and the recipient account list. Settings come from XML
 * Param elements found at any depth under any root name. They are read through typed getters that
 * give null for a missing name, and they can be copied and merged. Accounts are matched by
 * trimmed, case-insensitive address.
 */
using System;
using System.Collections.Generic;
using Nortavex.Connector.Portal.Settings;
using Xunit;

namespace Nortavex.Connector.Portal.Tests
{
    public class SettingsTests
    {
        /// <summary>
        /// DaysBack sits inside a Group element, so the reader has to look below the root's direct
        /// children.
        /// </summary>
        private const string ConnectorXml =
            "<Settings><Param name=\"ImportSpam\">false</Param><Group><Param name=\"DaysBack\">14</Param></Group>" +
            "<Param name=\"Folder\">Inbox</Param></Settings>";

        [Fact]
        public void ParamsAreReadAtAnyDepthAndMissingOnesGiveNull()
        {
            var settings = new SettingsDictionaryBase(ConnectorXml);

            Assert.Equal(false, settings.GetBoolean("ImportSpam"));
            Assert.Equal(14, settings.GetInt32("DaysBack"));
            Assert.Equal("Inbox", settings.GetString("Folder"));
            Assert.Null(settings.GetInt32("Missing"));
            // A missing name reads as true here, while an explicit false is still returned as
            // false.
            Assert.True(settings.GetDefaultTrueBoolean("Missing"));
            Assert.False(settings.GetDefaultTrueBoolean("ImportSpam"));
            Assert.Null(new SettingsDictionaryBase("").GetString("Folder"));
        }

        [Fact]
        public void MergeOverwritesEqualNamesAndAddsNewOnes()
        {
            var settings = new SettingsDictionaryBase(ConnectorXml);
            // The merge goes into the copy, and the last assertion shows the original keeps Inbox,
            // so the copy does not share its values.
            var copy = new SettingsDictionaryBase(settings);

            copy.MergeFrom(new SettingsDictionaryBase("<Settings><Param name=\"Folder\">Archive</Param><Param name=\"Limit\">5</Param></Settings>"));

            Assert.Equal("Archive", copy.GetString("Folder"));
            Assert.Equal(5, copy.GetInt32("Limit"));
            Assert.Equal(14, copy.GetInt32("DaysBack"));
            Assert.Equal("Inbox", settings.GetString("Folder"));
        }

        [Fact]
        public void BadValuesAndRepeatedNamesThrow()
        {
            // A value of yes is refused with FormatException. Two Params with one name are refused
            // with ArgumentException while the dictionary is being built.
            Assert.Throws<FormatException>(() => new SettingsDictionaryBase("<S><Param name=\"On\">yes</Param></S>").GetBoolean("On"));
            Assert.Throws<ArgumentException>(() => new SettingsDictionaryBase("<S><Param name=\"A\">1</Param><Param name=\"A\">2</Param></S>"));
        }

        [Fact]
        public void RecipientAccountsAreFoundByAddressIgnoringCaseAndBlanks()
        {
            var accounts = new RecipientEmailAccounts();
            // Stored with blanks and mixed case; both lookups below differ from it in case and
            // still match it.
            accounts.Add(new RecipientEmailAccount { Id = 7, Email = " Sales@Example.com " });

            Assert.True(accounts.Contains("sales@example.COM"));
            Assert.Equal(7, accounts.GetByEmail("SALES@example.com").Id);
            Assert.False(accounts.Contains("info@example.com"));
            Assert.Throws<KeyNotFoundException>(() => accounts.GetByEmail("info@example.com"));
        }

        [Fact]
        public void DuplicateOrEmptyAddressesAreRefused()
        {
            var accounts = new RecipientEmailAccounts();
            accounts.Add(new RecipientEmailAccount { Id = 1, Email = "support@example.com" });

            // Duplicates are detected after case folding, a blank address counts as missing, and a
            // null account gives ArgumentException.
            Assert.Throws<InvalidOperationException>(() => accounts.Add(new RecipientEmailAccount { Id = 2, Email = "SUPPORT@example.com" }));
            Assert.Throws<ArgumentNullException>(() => accounts.Add(new RecipientEmailAccount { Id = 3, Email = "  " }));
            Assert.Throws<ArgumentException>(() => accounts.Add(null));
        }
    }
}
