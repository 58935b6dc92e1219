using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.Serialization.Formatters.Binary;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using OblaTec.BusinessSuite;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Common;
using Nortavex.Controls.Explorer;

namespace Nortavex.Business.PortalAdministration
{
    /// <summary>
    /// Base of the administration overviews shown in the explorer. The explorer creates the item
    /// for the navigation entry and, since it is an <see cref="INavigationItemController"/>, lets
    /// it build its own view. An overview has no tag folders; each keeps its widget settings per
    /// user under a key of its own.
    /// </summary>
    public abstract class OverviewBaseItem : BusinessSuiteBase, INavigationItemController
    {
        private const string FolderSplitterPositionKey = "FolderSplitterPositionKey";

        /// <summary>
        /// Key of the overview's settings when it is shown in a form of its own.
        /// </summary>
        public abstract string SingleSettingsFormKey { get; }

        public abstract Task<INavigationItemView> GetView();

        public Task<NavigationItemFolderList> GetItemFolders(IInteractive interactive)
        {
            return Task.FromResult(new NavigationItemFolderList());
        }

        public Task SetFolderViewForShow(IInteractive interactive, NavigationItemFolderInfo folder)
        {
            return Task.CompletedTask;
        }

        public NavigationItemFolderList SetItemFolders(IEnumerable<NavigationItemFolderInfo> list)
        {
            return list == null ? new NavigationItemFolderList() : new NavigationItemFolderList(list);
        }

        /// <summary>
        /// Null removes the stored position.
        /// </summary>
        public void SaveFolderSplitterPosition(IInteractive interactive, int? value)
        {
            if (value.HasValue)
            {
                UserSettings.SetValue(FolderSplitterPositionKey, value.Value);
            }
            else if (UserSettings.KeyExists(FolderSplitterPositionKey))
            {
                UserSettings.RemoveValue(FolderSplitterPositionKey);
            }
            UserSettings.Write();
        }

        /// <summary>
        /// A stored 0, like a missing key, is no position.
        /// </summary>
        public int? LoadFolderSplitterPosition(IInteractive interactive)
        {
            var position = UserSettings.GetInteger(FolderSplitterPositionKey);
            return position == 0 ? (int?)null : position;
        }

        /// <summary>
        /// The explorer drops the overview: the item is closed.
        /// </summary>
        public void Dispose()
        {
            if (!IsClosed)
            {
                Close();
            }
        }

        /// <summary>
        /// The user's stored settings object, or a new one when none is stored or it can't be read
        /// (stored and read as the base-data overview does).
        /// </summary>
        public TSettingsObject GetOverviewSettings<TSettingsObject>(string widgetSettingsKey)
            where TSettingsObject : new()
        {
            var widgetSettings = new TSettingsObject();
            UserSettings.LoadUserSetting(widgetSettingsKey, stream =>
            {
                var formatter = new BinaryFormatter { Binder = new PortalDevelopment.Configuration.BaseDataOverviewItem.SettingsTypeBinder(typeof(TSettingsObject)) };
                stream.Seek(0, SeekOrigin.Begin);
                widgetSettings = (TSettingsObject)formatter.Deserialize(stream);
            });
            return widgetSettings;
        }

        /// <summary>
        /// Null leaves the stored settings as they are.
        /// </summary>
        public void SaveOverviewSettings<TSettingsObject>(TSettingsObject widgetSettings, string widgetSettingsKey)
        {
            if (widgetSettings == null)
            {
                return;
            }
            UserSettings.SaveUserSetting(widgetSettingsKey, stream => new BinaryFormatter().Serialize(stream, widgetSettings));
        }
    }
}
