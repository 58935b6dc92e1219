/*
 * Backs a dialog where the user picks database or local storage for their settings, switches the
 * editing of default user settings on or off, and resets settings to defaults. OnCreate seeds two
 * boolean storage properties from the user's current storage, and OnPropertyChanged keeps them
 * opposite to each other. OnLayout and UpdateControls lock those properties and two buttons while
 * default settings are activated. Button clicks go through OnControlEvent to handlers that first
 * refuse to run when other top-level forms are open, then reload the explorer view before and
 * after the change. When the storage changes, the user may choose to copy all settings from the
 * old store into the new one.
 */
using System;
using System.Linq;
using Nortavex;
using Nortavex.BW2Client.Extensions.UserSettings.Storage;
using BW2Browser = OblaTec.BW2Browser;
using Control = OblaTec.BW2Browser.Forms.Control;

namespace Nortavex.Business.Common.Explorer
{
    /// <summary>
    /// Shows client settings e.g. for replication.
    /// </summary>
    public class ClientSettingsDialog : BW2Browser.BusinessObjects.BusinessItem
    {
        #region Constants
        /// <summary>
        /// The two storage properties act like radio buttons: OnCreate sets them to opposite
        /// values, and OnPropertyChanged restores that after a user edit.
        /// </summary>
        private const string LocalSettingsPropertyName = "Runtime_LocalSettings";
        private const string DatabaseSettingsPropertyName = "Runtime_DatabaseSettings";
        /// <summary>
        /// OnControlEvent matches these button names against sender.Name, and UpdateControls uses
        /// them to look the buttons up in Host.
        /// </summary>
        private const string ActivateDefaultSettingsButtonName = "btnActivateDefaultSettings";
        private const string SaveSettingsStorageButtonName = "btnSaveSettingsStorage";
        private const string ResetSettingsButtonName = "btnResetToDefaultSettings";
        #endregion

        /// <summary>
        /// Trace source for user settings
        /// </summary>
        static private readonly System.Diagnostics.TraceSource ts = new System.Diagnostics.TraceSource("Portal.UserSettings");

        #region Members
        /// <summary>
        /// Cached copy of Portal.User.IsDefaultUserSettingsActivated, refreshed on every
        /// UpdateControls call.
        /// </summary>
        private bool isDefaultSettingsEditActivated; 
        #endregion

        #region Public members
        /// <summary>
        /// explorerController
        /// </summary>
        public IExplorerController ExplorerController { get; set; }
        #endregion

        /// <summary>
        /// OnCreate event handler
        /// </summary>
        protected override void OnCreate()
        {
            base.OnCreate();
            // Change notification is suppressed while the initial values are written and switched
            // back on at the end.
            SuppressPropertyChanged = true;
            Properties.Add(LocalSettingsPropertyName, BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean);
            Properties.Add(DatabaseSettingsPropertyName, BW2Browser.BusinessObjects.BusinessProperty.BusinessPropertyDataTypeEnum.tBoolean);

            // Example: settings stored in the database gives Database = true and Local = false.
            var isCurrentSettingsStoredInDatabase = this.Portal.User.AreUserSettingStoredInDatabase;
            Properties[DatabaseSettingsPropertyName].ManagedValue = isCurrentSettingsStoredInDatabase;
            Properties[LocalSettingsPropertyName].ManagedValue = !isCurrentSettingsStoredInDatabase;
            SuppressPropertyChanged = false;
        }

        /// <summary>
        /// OnLayout event handler
        /// </summary>
        protected override void OnLayout()
        {
            base.OnLayout();
            // The read-only flags and button states are applied here, once the layout exists.
            UpdateControls();
        }

        protected override void OnPropertyChanged(BW2Browser.BusinessObjects.BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            // Only the two storage flags are coupled; other properties just go through the base
            // handler.
            if (LocalSettingsPropertyName == sender.Name || DatabaseSettingsPropertyName == sender.Name)
            {
                var anotherPropertyName = LocalSettingsPropertyName == sender.Name ? DatabaseSettingsPropertyName : LocalSettingsPropertyName;
                // Equal values mean the pair lost its exclusivity. Setting Local to true while
                // Database is true turns Database false, and clearing Local while Database is
                // false turns Database true. If the values already differ, nothing is written.
                if (Properties[anotherPropertyName].ValueAsBoolean == sender.ValueAsBoolean)
                {
                    // Suppression keeps this second write from triggering the coupling logic
                    // again.
                    SuppressPropertyChanged = true;
                    Properties[anotherPropertyName].ManagedValue = !sender.ValueAsBoolean;
                    SuppressPropertyChanged = false;
                }
            }
        }

        /// <summary>
        /// OnControlEvent event handler
        /// </summary>
        /// <param name="sender">controller</param>
        /// <param name="e">ControlEventArg object</param>
        protected override async void OnControlEvent(Control sender, BW2Browser.Forms.ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            // Only clicks are handled, and names that match no case fall through the switch.
            if (e.Name == "Click")
            {
                switch (sender.Name)
                {
                    case ActivateDefaultSettingsButtonName:
                        // Each handler runs inside ExecuteAsInteractiveAsync; the lambda ignores
                        // its interactive argument.
                        await ExecuteAsInteractiveAsync<BW2Browser.IInteractive>(async i => await OnActivateDefaultSettingsButtonPressed());
                        break;
                    case SaveSettingsStorageButtonName:
                        await ExecuteAsInteractiveAsync<BW2Browser.IInteractive>(async i => await OnSaveSettingsStorageButtonPressed());
                        break;
                    case ResetSettingsButtonName:
                        await ExecuteAsInteractiveAsync<BW2Browser.IInteractive>(async i => await OnResetSettingsButtonPressed());
                        break;
                }
            }
        }

        #region Private methods
        private async System.Threading.Tasks.Task OnActivateDefaultSettingsButtonPressed()
        {
            // Throws before any setting changes if the dialog has no form or other records are
            // still open.
            CheckForOpenForms();
            await ExplorerController.ReloadView(); // Close current explorer to avoid conflicts with changed settings

            // The same button toggles default settings activation in either direction.
            if (this.Portal.User.IsDefaultUserSettingsActivated)
            {
                this.Portal.User.DeactivateDefaultUserSettings();
            }
            else
            {
                this.Portal.User.ActivateDefaultUserSettings();
            }

            // The second reload rebuilds the explorer under the changed settings.
            await ExplorerController.ReloadView();

            ExplorerController?.Info?.ChangeTitle();
            ExplorerController?.Info?.ChangeIcon();
            // Refreshes the button caption and the read-only state to match the new activation
            // state.
            UpdateControls();
        }

        private async System.Threading.Tasks.Task OnSaveSettingsStorageButtonPressed()
        {
            var databaseSettingsEnabled = Properties[DatabaseSettingsPropertyName].ValueAsBoolean;
            var localSettingsEnabled = Properties[LocalSettingsPropertyName].ValueAsBoolean;

            // Equal flags only occur if the pair lost its exclusivity; the error is traced and the
            // method continues.
            if (databaseSettingsEnabled == localSettingsEnabled)
                Nortavex.Diagnostics.Extensions.TraceSourceExtensions.Error(ts, new InvalidOperationException($"Database settings storage enabled : {databaseSettingsEnabled}. Local settings storage enabled: {localSettingsEnabled}"), "Failed to change settings storage.");

            var isCurrentSettingsStoredInDatabase = this.Portal.User.AreUserSettingStoredInDatabase;
            // Nothing happens when the selection already matches the current storage. Example:
            // settings stored in the database with Database checked returns here, with no reload.
            if (databaseSettingsEnabled & isCurrentSettingsStoredInDatabase || localSettingsEnabled && !isCurrentSettingsStoredInDatabase)
                return;

            CheckForOpenForms();
            await ExplorerController.ReloadView(); // Close current explorer to avoid conflicts with changed settings

            // If both flags are false, this branch deactivates database storage.
            if (databaseSettingsEnabled)
            {
                ActivateUserSettingStoredInDatabase();
            }
            else
            {
                DeactivateUserSettingStoredInDatabase();
            }

            await ExplorerController.ReloadView();
        }

        private async System.Threading.Tasks.Task OnResetSettingsButtonPressed()
        {
            CheckForOpenForms();

            // Settings are reset through the cache manager taken from the container, and the
            // reload then shows the defaults.
            ContainerFactory.GetItem<BW2Browser.IUserSettingsCacheManager>().ResetToDefaultSettings();
            await ExplorerController.ReloadView();
        }

        private void DeactivateUserSettingStoredInDatabase()
        {
            // Returns early if settings are already local, so repeated calls do nothing.
            if (!this.Portal.User.AreUserSettingStoredInDatabase)
            {
                return;
            }

            // Storage switches whatever the answer. Yes is the default, and Yes copies the
            // database settings into file-system storage.
            this.Portal.User.DeactivateUserSettingStoredInDatabase();
            if (this.Ask<BW2Browser.IInteractive>(BW2Browser.YesNoResult.Yes, "UserSettings.CopyDatabaseToLocalQuestion") == BW2Browser.YesNoResult.Yes)
            {
                ReplaceStorage(new FileSystemSettingsStorage(this.Portal), new DatabaseSettingsStorage(this.Portal));
            }
        }

        private void ActivateUserSettingStoredInDatabase()
        {
            if (this.Portal.User.AreUserSettingStoredInDatabase)
            {
                return;
            }

            this.Portal.User.ActivateUserSettingStoredInDatabase();
            // Storage switches first. Answering Yes then makes the database store take over every
            // local file-system setting through ReplaceAll.
            if (this.Ask<BW2Browser.IInteractive>(BW2Browser.YesNoResult.Yes, "UserSettings.CopyLocalToDatabaseQuestion") == BW2Browser.YesNoResult.Yes)
            {
                ReplaceStorage(new DatabaseSettingsStorage(this.Portal), new FileSystemSettingsStorage(this.Portal));
            }
        }

        /// <summary>
        /// targetStorage receives the data and sourceStorage supplies it; the argument order
        /// decides the direction of the copy.
        /// </summary>
        private void ReplaceStorage(IUserSettingsStorage targetStorage, IUserSettingsStorage sourceStorage)
        {
            this.Portal.Application.Hourglass();
            try
            {
                targetStorage.ReplaceAll(sourceStorage);
            }
            finally
            {
                // The finally block ends the hourglass even if ReplaceAll throws.
                this.Portal.Application.EndHourglass();
            }
        }

        private void UpdateControls()
        {
            // While default settings are activated, both storage choices are read-only and the
            // save and reset buttons are disabled.
            this.isDefaultSettingsEditActivated = this.Portal.User.IsDefaultUserSettingsActivated;
            Properties[DatabaseSettingsPropertyName].ReadOnly = this.isDefaultSettingsEditActivated;
            Properties[LocalSettingsPropertyName].ReadOnly = this.isDefaultSettingsEditActivated;

            // Without a Host only the property flags are updated, and the buttons are left alone.
            if (this.Host != null)
            {
                // The caption key flips between the deactivate and activate texts to match the
                // current state.
                var button = this.Host[ActivateDefaultSettingsButtonName] as BW2Browser.Controls.Button;
                button.CaptionKey = this.isDefaultSettingsEditActivated
                        ? "UserSettings.DeactivateDefaultUserSettings"
                        : "UserSettings.ActivateDefaultUserSettings";

                var saveSettingsButton = this.Host[SaveSettingsStorageButtonName] as BW2Browser.Controls.Button;
                saveSettingsButton.Enabled = !this.isDefaultSettingsEditActivated;

                var resetSettingsButton = this.Host[ResetSettingsButtonName] as BW2Browser.Controls.Button;
                resetSettingsButton.Enabled = !this.isDefaultSettingsEditActivated;
            }
        }

        private void CheckForOpenForms()
        {
            // A missing Host or form means the call did not come from the dialog UI, so it throws.
            if (this.Host?.GetForm == null)
            {
                throw new InvalidOperationException("Client settings storage can be changed only from UI.");
            }

            // Selects visible, undisposed top-level forms with no owner and no parent, leaving out
            // this dialog's own form.
            var otherOpenForms = System.Windows.Forms.Application.OpenForms?.Cast<System.Windows.Forms.Form>().Where(i => i != this.Host.GetForm && i.Owner == null && i.Parent == null && i.Visible && !i.IsDisposed && !i.Disposing).ToList();
            // One such other form is allowed; two or more throw a localizable error, so the
            // storage change never starts.
            if (otherOpenForms.Count > 1)
            {
                throw new LocalizableException("UserSettings.ItemsOpen", "There are still open records. Settings storage can not be changed.");
            }
        }
        #endregion
    }
}
