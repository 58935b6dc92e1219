/*
 * Drives a hidden-to-tray window that checks a portal for new service-pack versions, shows what
 * was found and applies the update on request. Init builds the bound parameter layout, the ribbon
 * and the tray icon, and OnLoad then verifies the portal connection, loads the title and moves the
 * window to the tray. Every ribbon action follows one pattern: DisableAndHideControls, a status
 * caption and marquee bar, an awaited model task, then a finally block that re-enables a chosen
 * set of buttons. The Enabled state of checkVersionButton doubles as a "not busy" flag for closing
 * and for restoring from the tray. While in the tray, AutoCheckVersion reruns CheckVersion once a
 * day until it enables the update button.
 */
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraBars;
using DevExpress.XtraBars.Ribbon;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Prime.AdminConsole.Models;
using Nortavex.Prime.AdminConsole.Properties;
using Nortavex.Prime.AdminConsole.Views.Controls;
using Nortavex.Utils;

namespace Nortavex.Prime.AdminConsole.Views.Home
{
    /// <summary>
    /// Form whose fields are bound through bindingSource to the HomeViewModel passed to Init, which
    /// also runs every long operation.
    /// </summary>
    internal class HomeView
        : BaseView<HomeViewModel>,
        IHomeView
    {
        private RibbonControl ribbon;
        private RibbonPage mainPage;
        private RibbonPageGroup actionPageGroup;
        private BarButtonItem checkVersionButton;
        private BarButtonItem clearNewVersionsButton;
        private BarButtonItem updatePortalButton;
        private BarButtonItem resetPortalUrlButton;
        private BarButtonItem aboutButton;
        private LayoutControl layout;
        private LabelControl releaseNotesControl;
        private LayoutControlItem releaseNotesItem;
        private MemoEdit infoControl;
        private BarStaticItem statusItem;
        private BarEditItem progressBarrItem;
        private BindingSource bindingSource;
        private NotifyIcon notifyIcon;

        /// <summary>
        /// Format string whose {0} receives the major.minor part of the latest version found by
        /// CheckVersion.
        /// </summary>
        private const string ReleaseNotesUri = "https://www.vendor.example/ReleaseDocuments/ServicePacks/v{0}/Release%20Notes.htm";

        private const string HelpUri = "https://www.vendor.example/ReleaseDocuments/ServicePacks/Help.htm";

        /// <summary>
        /// Guards AutoCheckVersion against running two timed loops at once; cleared in its finally
        /// block.
        /// </summary>
        private bool isAutoCheckVersion;
        /// <summary>
        /// Appended to Model.PrimeUpdaterVersionUri to form the download link shown when the
        /// updater itself has a newer version.
        /// </summary>
        private const string PrimeUpdaterMsiName = "Nortavex.PrimeUpdate.msi";
        /// <summary>
        /// Layout item holding that link; its Visibility is also read by
        /// ShowNotifyAboutNewVersionForUpdater to decide whether to notify.
        /// </summary>
        private LayoutControlItem primeUpdaterNewVersionItem;

        /// <summary>
        /// Order matters: base.Init must run first so that Model is set before InitLayoutItems
        /// builds the binding source and the updater link from it.
        /// </summary>
        public override void Init(HomeViewModel model)
        {
            base.Init(model);
            Height = 600;
            Width = 800;
            InitLayoutItems();
            InitRibbon();
            InitNotifyIcon();
        }

        /// <summary>
        /// Async void so the form appears at once while the portal checks run; every action button
        /// stays disabled until the connection and title checks finish.
        /// </summary>
        protected override async void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            infoControl.Text = Resources.Waiting;
            checkVersionButton.Enabled = false;
            clearNewVersionsButton.Enabled = false;
            updatePortalButton.Enabled = false;

            statusItem.Caption = Resources.VerifyPortalUrlText;
            progressBarrItem.Visibility = BarItemVisibility.Always;
            releaseNotesItem.Visibility = LayoutVisibility.Never;
            primeUpdaterNewVersionItem.Visibility = LayoutVisibility.Never;

            // A failed connection check closes the form; OnClosing lets it close because
            // checkVersionButton is still disabled here.
            if (!await Model.CheckPortalConnectionTask(Model))
            {
                Close();
            }

            try
            {
                // Passing true re-reads the bound property metadata, so the editors show whatever
                // the connection check loaded into the model.
                bindingSource.ResetBindings(true);
                var title = await Model.GetTitleTask(Model);
                Text = title;
                checkVersionButton.Enabled = true;
                statusItem.Caption = Resources.ReadyText;
                infoControl.Text = string.Empty;
            }
            catch (Exception ex)
            {
                // After an await the form may already be closed, so controls are touched only
                // while the window still has a live handle.
                if (IsHandleCreated && !IsDisposed && !Disposing)
                {
                    infoControl.Text = ex.Message;
                    statusItem.Caption = Resources.ErrorText;
                }
            }
            finally
            {
                if (IsHandleCreated && !IsDisposed && !Disposing)
                {
                    progressBarrItem.Visibility = BarItemVisibility.Never;
                    // Hides the window only when the model reports a current version; otherwise
                    // the window stays on screen.
                    await HideInSystemTray();
                }
            }
        }

        /// <summary>
        /// Turns the close button into "minimise to tray" when the form is idle and a current
        /// version is known.
        /// </summary>
        protected override async void OnClosing(CancelEventArgs e)
        {
            base.OnClosing(e);
            // A disabled check button means an operation is running or the tray Exit item was
            // chosen, and in both cases the close goes through.
            if (!checkVersionButton.Enabled)
            {
                return;
            }

            var closingArgs = e as FormClosingEventArgs;
            if (closingArgs != null && closingArgs.CloseReason == CloseReason.WindowsShutDown)
            {
                return;
            }

            // Set before the first await, because an async void handler returns to the caller at
            // its first await and only this synchronous part can cancel the close. With an empty
            // CurrentVersion, Cancel stays false and the form closes.
            e.Cancel = !Model.CurrentVersion.IsEmpty();
            if (!e.Cancel)
            {
                return;
            }

            await HideInSystemTray();
        }

        /// <summary>
        /// Shared by OnLoad and OnClosing; awaiting it keeps the caller suspended for as long as
        /// the timed check loop runs.
        /// </summary>
        private async Task HideInSystemTray()
        {
            if (Model.CurrentVersion.IsEmpty())
            {
                return;
            }

            Hide();
            notifyIcon.Visible = true;
            await AutoCheckVersion();
        }

        /// <summary>
        /// Sleeps until the next Model.AutoCheckVersionTime, runs CheckVersion, and repeats until a
        /// check enables the update button. Leaves early if the window was restored or closed
        /// during the wait.
        /// </summary>
        private async Task AutoCheckVersion()
        {
            if (!IsHandleCreated || IsDisposed || Disposing || !notifyIcon.Visible)
            {
                return;
            }

            if (isAutoCheckVersion)
            {
                return;
            }
            isAutoCheckVersion = true;
            try
            {
                while (!updatePortalButton.Enabled)
                {
                    var now = DateTime.Now;
                    // Picks today's or tomorrow's date for the next run: with AutoCheckVersionTime
                    // 09:00 and now 14:00 the time has passed, so the delay is tomorrow 00:00 + 9h
                    // − today 14:00 = 19h. At 08:00 the delay is 1h, and exactly at 09:00 it is
                    // zero.
                    var autoCheckVersionDate = now.TimeOfDay > Model.AutoCheckVersionTime ? now.Date.AddDays(1) : now.Date;
                    await Task.Delay(autoCheckVersionDate + Model.AutoCheckVersionTime - now);
                    // Double-clicking the tray icon hides it, so a restored window ends the loop
                    // here instead of checking in the background.
                    if (!IsHandleCreated || IsDisposed || Disposing || !notifyIcon.Visible)
                    {
                        return;
                    }

                    await CheckVersion();
                    // Runs every cycle, even when no portal version was found, so the updater
                    // notice can still appear on its own.
                    ShowNotifyAboutNewVersionForUpdater();
                }

                // Reached only when a check has enabled updatePortalButton, which means new portal
                // versions are waiting.
                ShowNotify();
            }
            finally
            {
                isAutoCheckVersion = false;
            }
        }

        private void ShowNotify()
        {
            notifyIcon.Icon = Resources.NotificationIcon;
            notifyIcon.ShowBalloonTip(TimeSpan.FromSeconds(2).Milliseconds, Text, Resources.NotifyTipText, ToolTipIcon.Info);
        }

        /// <summary>
        /// Shows the updater notice only while the window is in the tray and CheckVersion has made
        /// the updater link visible.
        /// </summary>
        private void ShowNotifyAboutNewVersionForUpdater()
        {
            if (!notifyIcon.Visible)
            {
                return;
            }

            if (primeUpdaterNewVersionItem.Visibility != LayoutVisibility.Always)
            {
                return;
            }

            notifyIcon.Icon = Resources.NotificationIcon;
            notifyIcon.ShowBalloonTip(TimeSpan.FromSeconds(2).Milliseconds, Text, "The new version of the Prime Update is available", ToolTipIcon.Info);
        }

        /// <summary>
        /// Builds the tray icon once; the early return keeps repeated calls from creating a second
        /// icon.
        /// </summary>
        private void InitNotifyIcon()
        {
            if (notifyIcon != null)
            {
                return;
            }

            notifyIcon = new NotifyIcon();
            notifyIcon.Visible = false;
            notifyIcon.Icon = Icon;
            notifyIcon.Text = @"Nortavex Prime Updater";

            var contextMenu = new ContextMenu(
                new[]
                {
                    new MenuItem(Resources.ExitText, (s, e) =>
                    {
                        // Disabling the check button before Close makes OnClosing let the close
                        // through instead of sending the window back to the tray.
                        checkVersionButton.Enabled = false;
                        Close();
                    } )
                });
            notifyIcon.ContextMenu = contextMenu;
            notifyIcon.DoubleClick += (s, e) =>
            {
                // Ignores double-clicks while an operation is running, using the same busy flag as
                // OnClosing.
                if (!checkVersionButton.Enabled)
                {
                    return;
                }
                // Restores the form icon in place of the notification icon that ShowNotify may
                // have set.
                notifyIcon.Icon = Icon;
                Show();
                WindowState = FormWindowState.Normal;
                Activate();
                // Hiding the icon also tells a waiting AutoCheckVersion loop to stop after its
                // delay.
                notifyIcon.Visible = false;
            };
        }

        /// <summary>
        /// Builds a table group of credentials and wait times bound to the model, then stacks the
        /// updater link, the release notes link and the read-only info memo below it in that order.
        /// </summary>
        private void InitLayoutItems()
        {
            layout = this.AddLayout();
            layout.BeginInit();
            bindingSource = new BindingSource { DataSource = Model };
            // With automatic tab order off, the TabIndex values 0–4 below set the order: user,
            // password, then the three wait-time editors.
            layout.OptionsFocus.EnableAutoTabOrder = false;

            var parametersGroup = layout.Root.AddGroup(Resources.ParametersText);
            parametersGroup.LayoutMode = LayoutMode.Table;
            // The extra column is needed for the index 1 and 2 lookups below; the extra row gives
            // room for the third wait-time editor at RowIndex 2.
            parametersGroup.OptionsTableLayoutGroup.AddRow();
            parametersGroup.OptionsTableLayoutGroup.AddColumn();

            // Every row gets a fixed 27-pixel height, so the group does not stretch when the
            // window is resized.
            foreach (RowDefinition d in parametersGroup.OptionsTableLayoutGroup.RowDefinitions)
            {
                d.SizeType = SizeType.Absolute;
                d.Height = 27;
            }

            // A narrow 30-pixel column 1 separates the credential fields in column 0 from the
            // wait-time editors in column 2, which is fixed at 320 pixels.
            var columnOne = parametersGroup.OptionsTableLayoutGroup.ColumnDefinitions[1];
            columnOne.SizeType = SizeType.Absolute;
            columnOne.Width = 30;

            var columnTwo = parametersGroup.OptionsTableLayoutGroup.ColumnDefinitions[2];
            columnTwo.SizeType = SizeType.Absolute;
            columnTwo.Width = 320;

            var userItem = parametersGroup.AddItem(Resources.UserText + @":");
            userItem.Control = new TextEdit();
            userItem.Control.TabIndex = 0;
            // Binding through bindingSource writes the edit back into Model.User; CheckVersion and
            // UpdatePortal call Validate first so a value still being typed is committed.
            userItem.Control.DataBindings.Add(nameof(TextEdit.EditValue), bindingSource, nameof(HomeViewModel.User));
            userItem.OptionsTableLayoutItem.ColumnIndex = 0;
            userItem.OptionsTableLayoutItem.RowIndex = 0;
            userItem.TextAlignMode = TextAlignModeItem.CustomSize;
            userItem.TextSize = new Size(60, 0);

            var passwordEdit = new TextEdit();
            passwordEdit.TabIndex = 1;
            passwordEdit.DataBindings.Add(nameof(TextEdit.EditValue), bindingSource, nameof(HomeViewModel.Password));
            passwordEdit.Properties.UseSystemPasswordChar = true;
            var passwordItem = parametersGroup.AddItem(Resources.PasswordText + @":", passwordEdit);
            passwordItem.OptionsTableLayoutItem.ColumnIndex = 0;
            passwordItem.OptionsTableLayoutItem.RowIndex = 1;
            passwordItem.TextAlignMode = TextAlignModeItem.CustomSize;
            passwordItem.TextSize = new Size(60, 0);

            var waitSecondsForServerRestartEdit = new SpinEdit();
            waitSecondsForServerRestartEdit.TabIndex = 2;
            // Integer spinner limited to 60–600 seconds; the sessions editor further down allows
            // 1–600.
            waitSecondsForServerRestartEdit.Properties.MinValue = 60;
            waitSecondsForServerRestartEdit.Properties.MaxValue = 600;
            waitSecondsForServerRestartEdit.Properties.IsFloatValue = false;
            waitSecondsForServerRestartEdit.DataBindings.Add(nameof(SpinEdit.EditValue), bindingSource, nameof(HomeViewModel.WaitSecondsForServerRestart));

            var waitSecondsForServerRestartEditItem = parametersGroup.AddItem(Resources.WaitSecondsForServerRestartText + @":", waitSecondsForServerRestartEdit);
            waitSecondsForServerRestartEditItem.OptionsTableLayoutItem.ColumnIndex = 2;
            waitSecondsForServerRestartEditItem.OptionsTableLayoutItem.RowIndex = 0;

            var waitSecondsForServiceRestartEdit = new SpinEdit();
            waitSecondsForServiceRestartEdit.TabIndex = 3;
            waitSecondsForServiceRestartEdit.Properties.MinValue = 60;
            waitSecondsForServiceRestartEdit.Properties.MaxValue = 600;
            waitSecondsForServiceRestartEdit.Properties.IsFloatValue = false;
            waitSecondsForServiceRestartEdit.DataBindings.Add(nameof(SpinEdit.EditValue), bindingSource, nameof(HomeViewModel.WaitSecondsForServiceRestart));

            var waitSecondsForServiceRestartEditItem = parametersGroup.AddItem(Resources.WaitSecondsForServiceRestartText + @":", waitSecondsForServiceRestartEdit);
            waitSecondsForServiceRestartEditItem.OptionsTableLayoutItem.ColumnIndex = 2;
            waitSecondsForServiceRestartEditItem.OptionsTableLayoutItem.RowIndex = 1;

            var waitSecondsForUserToCloseSessionsEdit = new SpinEdit();
            waitSecondsForUserToCloseSessionsEdit.TabIndex = 4;
            waitSecondsForUserToCloseSessionsEdit.DataBindings.Add(nameof(SpinEdit.EditValue), bindingSource, nameof(HomeViewModel.WaitSecondsForUserToCloseSessions));
            waitSecondsForUserToCloseSessionsEdit.Properties.MinValue = 1;
            waitSecondsForUserToCloseSessionsEdit.Properties.MaxValue = 600;
            waitSecondsForUserToCloseSessionsEdit.Properties.IsFloatValue = false;
            var waitSecondsForUserToCloseSessionsEditItem = parametersGroup.AddItem(Resources.WaitSecondsForUserToCloseSessionsText + @":", waitSecondsForUserToCloseSessionsEdit);
            waitSecondsForUserToCloseSessionsEditItem.OptionsTableLayoutItem.ColumnIndex = 2;
            waitSecondsForUserToCloseSessionsEditItem.OptionsTableLayoutItem.RowIndex = 2;

            var primeUpdaterNewVersionControl = new HyperLabelControl();
            // The link target is built once here from the model's updater URI; a later change to
            // that URI does not update this text.
            primeUpdaterNewVersionControl.Text = $"<href={Model.PrimeUpdaterVersionUri}{PrimeUpdaterMsiName}>{Resources.NewVersionForPrimeUpdaterText}</href>";
            // Each AddItem below places the new item under the one passed in, which gives the
            // fixed top-to-bottom order.
            primeUpdaterNewVersionItem = layout.AddItem("Prime Updater:", primeUpdaterNewVersionControl, parametersGroup, InsertType.Bottom);
            primeUpdaterNewVersionItem.TextVisible = false;

            releaseNotesControl = new HyperLabelControl();
            releaseNotesItem = layout.AddItem("Release notes:", releaseNotesControl, primeUpdaterNewVersionItem, InsertType.Bottom);
            releaseNotesItem.TextVisible = false;
            infoControl = new MemoEdit();
            // Read-only because the memo only shows status text, errors and the version list built
            // by CheckVersion.
            infoControl.ReadOnly = true;
            var infoItem = layout.AddItem("Info", infoControl, releaseNotesItem, InsertType.Bottom);
            infoItem.TextVisible = false;
            layout.EndInit();
        }

        /// <summary>
        /// Creates a ribbon page with action and help groups, and a status bar holding a caption
        /// and a marquee progress bar that starts hidden.
        /// </summary>
        private void InitRibbon()
        {
            ribbon = this.AddRibbon();
            ribbon.BeginInit();
            mainPage = new RibbonPage(Resources.MainText);
            actionPageGroup = new RibbonPageGroup(Resources.ActionsText);
            var helpPageGroup = new RibbonPageGroup(Resources.HelpText);

            // Turns off the quick access toolbar, the application button and the customisation
            // options, so users cannot rearrange the buttons.
            ribbon.OptionsCustomizationForm.AllowLinkCustomization = false;
            ribbon.ShowDisplayOptionsMenuButton = DefaultBoolean.False;
            ribbon.ShowQatLocationSelector = false;
            ribbon.ShowToolbarCustomizeItem = false;
            ribbon.ShowItemCaptionsInQAT = false;
            ribbon.ToolbarLocation = RibbonQuickAccessToolbarLocation.Hidden;
            ribbon.ShowApplicationButton = DefaultBoolean.False;

            checkVersionButton = ribbon.Items.CreateButton(Resources.CheckForUpdateText);
            checkVersionButton.ImageOptions.LargeImage = Resources.CheckForUpdate;
            // Each item takes a fresh id from the bar manager so that no two items share one.
            checkVersionButton.Id = ribbon.Manager.GetNewItemId();
            checkVersionButton.ItemClick += async (s, e) => await CheckVersion();

            updatePortalButton = ribbon.Items.CreateButton(Resources.UpdatePortalText);
            updatePortalButton.ImageOptions.LargeImage = Resources.UpdatePortal;
            updatePortalButton.Id = ribbon.Manager.GetNewItemId();
            updatePortalButton.ItemClick += async (s, e) => await UpdatePortal();
            // Update and clear start disabled; CheckVersion enables them when its results allow.
            updatePortalButton.Enabled = false;

            clearNewVersionsButton = ribbon.Items.CreateButton(Resources.ClearNewVersionsText);
            clearNewVersionsButton.ImageOptions.LargeImage = Resources.ClearNewVersions;
            clearNewVersionsButton.Id = ribbon.Manager.GetNewItemId();
            clearNewVersionsButton.ItemClick += async (s, e) => await ClearNewVersions();
            clearNewVersionsButton.Enabled = false;

            resetPortalUrlButton = ribbon.Items.CreateButton(Resources.ResetPortalUrlText);
            resetPortalUrlButton.ImageOptions.LargeImage = Resources.ResetURL;
            resetPortalUrlButton.Id = ribbon.Manager.GetNewItemId();
            resetPortalUrlButton.ItemClick += async (s, e) => await ResetPortalUrl();

            actionPageGroup.ItemLinks.AddRange(
                new BarItem[]
                {
                    checkVersionButton,
                    updatePortalButton,
                    clearNewVersionsButton,
                    resetPortalUrlButton
                });

            var helpButton = ribbon.Items.CreateButton(Resources.HelpText);
            helpButton.ImageOptions.LargeImage = Resources.GenHelp;
            helpButton.Id = ribbon.Manager.GetNewItemId();
            helpButton.ItemClick += (s, e) => Process.Start(HelpUri);

            aboutButton = ribbon.Items.CreateButton(Resources.AboutText);
            aboutButton.ImageOptions.LargeImage = Resources.About;
            aboutButton.Id = ribbon.Manager.GetNewItemId();
            aboutButton.ItemClick += async (s, e) => await About();

            helpPageGroup.ItemLinks.AddRange(new BarItem[] { helpButton, aboutButton });
            mainPage.Groups.AddRange(new[] { actionPageGroup, helpPageGroup });

            var statusBar = new RibbonStatusBar();
            ribbon.StatusBar = statusBar;
            statusBar.Ribbon = ribbon;
            statusBar.Parent = this;
            // Left-aligned caption that each operation sets to waiting, done or error text.
            statusItem = new BarStaticItem { Alignment = BarItemLinkAlignment.Left, TextAlignment = StringAlignment.Far, Visibility = BarItemVisibility.Always };
            var repositoryProgressBarrItem = new RepositoryItemMarqueeProgressBar();
            repositoryProgressBarrItem.LookAndFeel.UseDefaultLookAndFeel = false;
            repositoryProgressBarrItem.LookAndFeel.Style = LookAndFeelStyle.UltraFlat;
            repositoryProgressBarrItem.ProgressViewStyle = ProgressViewStyle.Broken;
            repositoryProgressBarrItem.StartColor = Color.DarkGray;
            repositoryProgressBarrItem.EndColor = Color.DarkGray;
            // The repository item is registered with the ribbon before the edit item that shows it
            // is created.
            ribbon.RepositoryItems.Add(repositoryProgressBarrItem);
            progressBarrItem = new BarEditItem();
            progressBarrItem.Edit = repositoryProgressBarrItem;
            progressBarrItem.AutoFillWidth = true;
            progressBarrItem.Visibility = BarItemVisibility.Never;
            ribbon.Items.Add(progressBarrItem);
            ribbon.StatusBar.ItemLinks.AddRange(new BarItem[] { statusItem, progressBarrItem });
            ribbon.Pages.Add(mainPage);
            ribbon.EndInit();
        }

        /// <summary>
        /// Disabling the button while AboutTask runs stops a second click from starting a second
        /// run.
        /// </summary>
        private async Task About()
        {
            aboutButton.Enabled = false;
            await Model.AboutTask();
            aboutButton.Enabled = true;
        }

        /// <summary>
        /// Called at the start of each long operation; each operation's finally block decides which
        /// buttons to turn back on.
        /// </summary>
        private void DisableAndHideControls()
        {
            checkVersionButton.Enabled = false;
            clearNewVersionsButton.Enabled = false;
            updatePortalButton.Enabled = false;
            resetPortalUrlButton.Enabled = false;
            releaseNotesItem.Visibility = LayoutVisibility.Never;
            primeUpdaterNewVersionItem.Visibility = LayoutVisibility.Never;
        }

        /// <summary>
        /// Resets the stored portal URL, checks the connection again and reloads the title. On
        /// success only the check button is re-enabled, so the user must check again before
        /// updating.
        /// </summary>
        private async Task ResetPortalUrl()
        {
            DisableAndHideControls();

            infoControl.Text = Resources.Waiting;
            statusItem.Caption = Resources.ResettingThePortalUrlText;
            progressBarrItem.Visibility = BarItemVisibility.Always;

            try
            {
                await Model.ResetPortalUrlTask(Model);
                // A failed check after the reset closes the form, as in OnLoad.
                if (!await Model.CheckPortalConnectionTask(Model))
                {
                    Close();
                }
                var title = await Model.GetTitleTask(Model);
                Text = title;
                checkVersionButton.Enabled = true;
                statusItem.Caption = Resources.DoneText;
                infoControl.Text = Resources.UrlHasBeenResetText;
            }
            catch (Exception e)
            {
                if (IsHandleCreated && !IsDisposed && !Disposing)
                {
                    infoControl.Text = e.Message;
                    statusItem.Caption = Resources.ErrorText;
                }
            }
            finally
            {
                if (IsHandleCreated && !IsDisposed && !Disposing)
                {
                    progressBarrItem.Visibility = BarItemVisibility.Never;
                }
            }
        }

        /// <summary>
        /// Asks the model for new versions, lists the found items in the memo, and shows a release
        /// notes link for the major.minor version.
        /// </summary>
        private async Task CheckVersion()
        {
            // Commits any pending edit into the bound model so that the check uses the current
            // user, password and wait times.
            Validate();

            DisableAndHideControls();
            infoControl.Text = Resources.Waiting;
            statusItem.Caption = Resources.CheckingNewVersionText;
            progressBarrItem.Visibility = BarItemVisibility.Always;

            try
            {
                await Model.CheckVersionTask(Model);

                // The form may have closed during the check, for example from the tray Exit item,
                // so the UI is left alone.
                if (!IsHandleCreated || IsDisposed || Disposing)
                {
                    return;
                }

                statusItem.Caption = Resources.DoneText;

                if (Model.HasNewVersionForUpdater)
                {
                    primeUpdaterNewVersionItem.Visibility = LayoutVisibility.Always;
                }

                // With nothing new, the update button stays disabled, which also keeps
                // AutoCheckVersion looping.
                if (Model.VersionItems.IsEmpty())
                {
                    infoControl.Text = Resources.ThereIsNotNewVersionText;
                    return;
                }

                // The latest version is the name of the folder holding the first item path; for a
                // path ending in 7.3.2\12_Setup.sql this gives "7.3.2".
                var latestVersion = new DirectoryInfo(Path.GetDirectoryName(Model.VersionItems.First())).Name;
                var infoStrings = new List<string>
                {
                    Resources.TheNewVersionIsText + " " + latestVersion + @".",
                    string.Empty,
                    Resources.ItemsText + @":"
                };
                // Items are listed without extension and sorted by the number before the first
                // underscore, so 2_B comes before 10_A. A name without a numeric prefix makes
                // int.Parse throw, and the catch below shows that message.
                infoStrings.AddRange(Model.VersionItems
                    .Select(Path.GetFileNameWithoutExtension)
                    .OrderBy(i => int.Parse(i.Split('_')[0])));
                infoStrings.Add(string.Empty);
                infoStrings.Add("Web Application:");
                infoStrings.Add(Model.CportalDistributive ?? "None");
                infoControl.Lines = infoStrings.ToArray();

                // "7.3.2" becomes Version 7.3, which fills the release notes format string. A
                // folder name that is not a version makes the constructor throw into the same
                // catch.
                var version = new Version(latestVersion);
                var shortVersion = new Version(version.Major, version.Minor);
                releaseNotesControl.Text = "<href=" + string.Format(ReleaseNotesUri, shortVersion) + ">Release Notes</href>";
                releaseNotesItem.Visibility = LayoutVisibility.Always;
                // The only place the update button is enabled after a successful check, which ends
                // the AutoCheckVersion loop.
                updatePortalButton.Enabled = true;
            }
            catch (Exception e)
            {
                if (IsHandleCreated && !IsDisposed && !Disposing)
                {
                    infoControl.Text = e.Message;
                    statusItem.Caption = Resources.ErrorText;
                }
            }
            finally
            {
                if (IsHandleCreated && !IsDisposed && !Disposing)
                {
                    progressBarrItem.Visibility = BarItemVisibility.Never;
                    checkVersionButton.Enabled = true;
                    resetPortalUrlButton.Enabled = true;
                    // The clear button follows the model's flag, so it stays off when there are no
                    // local versions.
                    clearNewVersionsButton.Enabled = Model.HasLocalVersions;
                    try
                    {
                        // The title refresh is best effort; if it fails, the earlier title stays
                        // and the check result shown above is not replaced by an error.
                        var title = await Model.GetTitleTask(Model);
                        Text = title;
                    }
                    catch
                    {
                    }
                }
            }
        }

        /// <summary>
        /// Deletes local copies of downloaded versions through the model. The update button stays
        /// disabled afterwards, so a new check is needed before updating.
        /// </summary>
        private async Task ClearNewVersions()
        {
            infoControl.Text = Resources.Waiting;
            DisableAndHideControls();

            statusItem.Caption = Resources.ClearingAllLocalNewVersionsText;
            progressBarrItem.Visibility = BarItemVisibility.Always;

            try
            {
                await Model.ClearNewVersionsTask();

                if (!IsHandleCreated || IsDisposed || Disposing)
                {
                    return;
                }

                statusItem.Caption = Resources.DoneText;
                infoControl.Text = string.Empty;
                // The view clears the flag itself so that a later CheckVersion does not enable the
                // clear button until the model sets it again.
                Model.HasLocalVersions = false;
            }
            catch (Exception e)
            {
                if (IsHandleCreated && !IsDisposed && !Disposing)
                {
                    infoControl.Text = e.Message;
                    statusItem.Caption = Resources.ErrorText;
                    // After a failed clear, the clear button is re-enabled so the user can retry;
                    // on success it stays off.
                    clearNewVersionsButton.Enabled = true;
                }
            }
            finally
            {
                if (IsHandleCreated && !IsDisposed && !Disposing)
                {
                    checkVersionButton.Enabled = true;
                    resetPortalUrlButton.Enabled = true;
                    progressBarrItem.Visibility = BarItemVisibility.Never;
                }
            }
        }

        /// <summary>
        /// Applies the found versions to the portal, then reloads the title, which may now show the
        /// new version.
        /// </summary>
        private async Task UpdatePortal()
        {
            // Commits the bound wait times and credentials before the update uses them.
            Validate();
            DisableAndHideControls();

            infoControl.Text = Resources.Waiting;
            statusItem.Caption = Resources.UpdatingThePortalText;
            progressBarrItem.Visibility = BarItemVisibility.Always;

            try
            {
                await Model.UpdatePortalTask(Model);

                if (!IsHandleCreated || IsDisposed || Disposing)
                {
                    return;
                }

                statusItem.Caption = Resources.DoneText;
                infoControl.Text = Resources.PortalWasUpdatedText;
            }
            catch (Exception e)
            {
                if (IsHandleCreated && !IsDisposed && !Disposing)
                {
                    infoControl.Text = e.Message;
                    statusItem.Caption = Resources.ErrorText;
                    // After a failed update, the update button is re-enabled for a retry; after a
                    // successful one it stays off until the next check finds something.
                    updatePortalButton.Enabled = true;
                }
            }
            finally
            {
                if (IsHandleCreated && !IsDisposed && !Disposing)
                {
                    try
                    {
                        // As in CheckVersion, a failed title refresh is ignored so the update
                        // result shown above stays in place.
                        var title = await Model.GetTitleTask(Model);
                        Text = title;
                    }
                    catch
                    {
                    }

                    checkVersionButton.Enabled = true;
                    clearNewVersionsButton.Enabled = true;
                    resetPortalUrlButton.Enabled = true;
                    progressBarrItem.Visibility = BarItemVisibility.Never;
                }
            }
        }
    }
}
