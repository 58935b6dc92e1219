/*
 * Checks the settings collection built from stored byte arrays, where integers are kept as the
 * bytes that BitConverter produces.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.BW2Client.Extensions.UserSettings;
using Xunit;

namespace Nortavex.BW2Client.Extensions.Tests
{
    public class SettingsCollectionTests
    {
        /// <summary>Settings as a storage reads them back: keys keep the case they were stored in.</summary>
        private static SettingsCollection Stored(string key, int value)
        {
            return new SettingsCollection(new Dictionary<string, byte[]> { { key, BitConverter.GetBytes(value) } });
        }

        [Fact]
        public void ChangingAStoredSettingListsItAsChanged()
        {
            var settings = Stored("SplitterVal", 300);

            // Overwriting a stored value puts it in ChangedItems with the new bytes, and later
            // reads return the new value.
            settings.SetValue("SplitterVal", 120);

            var change = Assert.Single(settings.ChangedItems);
            Assert.Equal(120, BitConverter.ToInt32(change.Value, 0));
            Assert.Equal(120, settings.GetInteger("SplitterVal"));
        }

        [Fact]
        public void AStoredZeroIsReturnedInsteadOfTheDefault()
        {
            // A stored 0 wins over the default, so the presence of the key decides rather than a
            // non-zero value; with no key, the default 300 comes back.
            Assert.Equal(0, Stored("SplitterVal", 0).GetIntegerOrDefault("SplitterVal", 300));
            Assert.Equal(300, new SettingsCollection().GetIntegerOrDefault("SplitterVal", 300));
        }
    }
}
