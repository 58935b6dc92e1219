/*
 * Declares a storage contract that reads, writes and deletes settings collections, each keyed by a
 * user settings business object.
 */
using System.Collections.Generic;

namespace Nortavex.BW2Client.Extensions.UserSettings.Storage
{
    public interface IUserSettingsStorage
    {
        SettingsCollection Read(UserSettingsBusinessObject settingsBusinessObject);
        /// <summary>
        /// Each tuple pairs a business object with its settings, so every stored entry can be
        /// enumerated without knowing the keys in advance.
        /// </summary>
        IEnumerable<(UserSettingsBusinessObject SettingsBusinessObject, SettingsCollection SettingsCollection)> ReadAll();
        void Write(SettingsCollection settingsCollection, UserSettingsBusinessObject settingsBusinessObject);
        void Delete(UserSettingsBusinessObject settingsBusinessObject);
        void DeleteAll();

        /// <summary>
        /// The source is another storage of the same contract.
        /// </summary>
        void ReplaceAll(IUserSettingsStorage sourceStorage);
    }
}
