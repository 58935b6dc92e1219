/*
 * Builds the explorer's main menu. It contains a search button, a create group, a user group, a
 * help button and, unless employee attendance tracking is disabled, an attendance timer button
 * placed first. GetMainMenuActions awaits two repository-backed helpers to fill the group items.
 * The other entries carry async delegates that run only when the user clicks them. The portal
 * supplies images, translations, configuration and the windowed business items. The attendance
 * service is resolved once in the constructor and shared by the menu build and the timer toggle.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using static OblaTec.BW2Browser.ImageCache;
using OblaTec.BW2Global;
using System;
using static Nortavex.Business.Constants.Activities;
using static Nortavex.Business.Constants.Common;
using Nortavex.Business.ERP.Services;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client;
using Nortavex.Controls;
using Nortavex.Controls.Explorer;
using Nortavex.ObjectModel;
using Nortavex.Utils;
using Nortavex.BW2Client.Extensions;

namespace Nortavex.Business.Common.Explorer
{
    public class MainMenuActionsService : IMainMenuActionsService
    {
        private readonly Portal portal;

        /// <summary>
        /// Resolved once per service instance; both the build-time state check and the click-time
        /// toggle query this same instance.
        /// </summary>
        private IEmployeeAttendanceService AttendanceService { get; }

        public MainMenuActionsService(Portal portal)
        {
            this.portal = portal;
            // Resolved eagerly, so the container must already hold an IEmployeeAttendanceService
            // registration when this service is constructed.
            this.AttendanceService = ContainerFactory.GetItem<IEmployeeAttendanceService>();
        }

        public virtual async Task<IEnumerable<IMainMenuAction>> GetMainMenuActions(IExplorerController explorerController)
        {
            var result = new List<IMainMenuAction>();

            // ISearchController is resolved inside the lambda, so a controller is fetched from the
            // container on every click, not once at build time.
            result.Add(new MainMenuActionItemInfo
            {
                Key = "Search",
                Image = portal.Images.GetImage("GenFindButton", new Size(32, 32), MatchingRule.BestMatch),
                Action = async i => await OpenSearch(i, explorerController, ContainerFactory.GetItem<ISearchController>())
            });

            // Items is awaited here, so the whole menu build waits for the repository call, and
            // the group keeps the list fetched at that moment.
            result.Add(new MainMenuActionGroupInfo
            {
                Key = "Create",
                Image = portal.Images.GetImage("GenNewButton", new Size(32, 32), MatchingRule.BestMatch),
                ActiveImage = portal.Images.GetImage("GenNewButtonActive", new Size(32, 32), MatchingRule.BestMatch),
                Items = await GetActionsOfCreate(explorerController)
            });

            result.Add(new MainMenuActionGroupInfo
            {
                Key = "User",
                Image = portal.Images.GetImage("GenUserButton", new Size(32, 32), MatchingRule.BestMatch),
                ActiveImage = portal.Images.GetImage("GenUserButtonActive", new Size(32, 32), MatchingRule.BestMatch),
                Items = await GetUserActions(explorerController)
            });

            result.Add(new MainMenuActionItemInfo
            {
                Key = "Help",
                Image = portal.Images.GetImage("GenHelpButton", new Size(32, 32), MatchingRule.BestMatch),
                Action = OpenHelp
            });

            // The state is read once, during the build. Disabled gives four entries. Stopped gives
            // five entries with the timer first and dims the info area. Running gives five entries
            // without the opacity change.
            var attendanceTimeState = AttendanceService.GetEmployeeAttendanceTimeState();
            if (attendanceTimeState != EmployeeAttendanceTimeState.Disabled)
            {
                // Prepend yields a new sequence rather than changing the list, so the result is
                // re-materialized and reassigned to put the timer at index 0.
                result = result.Prepend(new MainMenuActionItemInfo
                {
                    Key = "AttendanceTimer",
                    Image = portal.Images.GetImage("AttendanceTimer", new Size(32, 32), MatchingRule.BestMatch),
                    Action = async i => await ToggleAttendanceTimer(i, explorerController)
                }).ToList();
                
                // Only the stopped state triggers ChangeOpacity(true). The running state leaves
                // the info area as it is at build time.
                if(attendanceTimeState == EmployeeAttendanceTimeState.AttendanceTimerStopped)
                    explorerController.Info.ChangeOpacity(true);
            }

            return result;
        }

        private async Task<ICollection<MainMenuActionItemInfo>> GetActionsOfCreate(IExplorerController explorerController)
        {
            // Each returned id becomes one create action through GetActionOfCreate, and the Select
            // keeps the repository's order. An empty id list gives an empty Create group.
            var IdsOfUserForCreate = await explorerController.Repository.GetUserCreateBusinessObjectIds();
            var items = IdsOfUserForCreate.Select(explorerController.GetActionOfCreate).ToList();

            return items;
        }


        private async Task<ICollection<MainMenuActionItemInfo>> GetUserActions(IExplorerController explorerController)
        {
            // The id may be null. The iterator below then skips the email account entry.
            var userDefaultEmailAccountId = await explorerController.Repository.GetUserDefaultEmailAccountId();
            return GetUserActions(userDefaultEmailAccountId,explorerController).ToList();
        }


        /// <summary>
        /// Yields, in this order: user settings, event subscriptions, client settings, change
        /// password, the optional email account, my tags, license release and the optional company
        /// site change. That is six entries always and up to eight. Being an iterator, none of this
        /// runs until the caller enumerates it.
        /// </summary>
        private IEnumerable<MainMenuActionItemInfo> GetUserActions(long? userDefaultEmailAccountId,IExplorerController explorerController)
        {
            yield return new MainMenuActionItemInfo
            {
                Key = Constants.Common.Objects.UserSettings.Id.ToString(),
                Image = portal.Images.GetImage("settings", new Size(32, 32), MatchingRule.BestMatch),
                Text = portal.Translation.GetTranslationText("UserSettings"),
                Action = async i => await explorerController.CreateAndShowItem(Constants.Common.Objects.UserSettings.Id)
            };
            yield return new MainMenuActionItemInfo
            {
                Key = Constants.Common.Objects.UserEventSubscriptions.Id.ToString(),
                Image = portal.Images.GetImage("GenFollow", new Size(32, 32), MatchingRule.BestMatch),
                Text = portal.Translation.GetTranslationText("UserEventSubscriptions"),
                Action = async i => await explorerController.CreateAndShowDialog(Constants.Common.Objects.UserEventSubscriptions.Id)
            };
            yield return new MainMenuActionItemInfo
            {
                Key = Constants.Common.Objects.ClientSettings.Id.ToString(),
                Image = portal.Images.GetImage("ClientSettings", new Size(32, 32), MatchingRule.BestMatch),
                Text = portal.Translation.GetTranslationText("ClientSettings"),
                Action = async i => await OpenClientSettingsDialog(explorerController)
            };

            // This configuration lookup runs only when enumeration reaches this point, which is
            // during the ToList in the async overload. The key, image and caption then come from
            // the object's configuration rather than from translation texts.
            var changePasswordBusinessOnbjectInfo = portal.ConfigurationInfo.BusinessObjectInfos[Constants.Common.Objects.ChangePassword.Id];
            yield return new MainMenuActionItemInfo
            {
                Key = changePasswordBusinessOnbjectInfo.ID.ToString(),
                Image = portal.Images.GetImage(changePasswordBusinessOnbjectInfo.PictureKey, new Size(32, 32), MatchingRule.BestMatch),
                Text = changePasswordBusinessOnbjectInfo.CurrentCaption,
                Action = async i => await explorerController.CreateAndShowItem(changePasswordBusinessOnbjectInfo.ID)
            };

            if (userDefaultEmailAccountId.HasValue)
            {
                var emailAccountBusinessOnbjectInfo = portal.ConfigurationInfo.BusinessObjectInfos[Constants.Activities.Objects.EmailAccount.Id];
                // The key pairs the user's account id with the email account object id. The action
                // opens that existing record via OpenAndShowItem, while the other entries create
                // new items.
                var itemId = new ItemUniqueId(userDefaultEmailAccountId.Value, emailAccountBusinessOnbjectInfo.ID);
                yield return new MainMenuActionItemInfo
                {
                    Key = itemId.ToString(),
                    Image = portal.Images.GetImage(emailAccountBusinessOnbjectInfo.PictureKey, new Size(32, 32), MatchingRule.BestMatch),
                    Text = emailAccountBusinessOnbjectInfo.CurrentCaption,
                    Action = async i => await explorerController.OpenAndShowItem(itemId)
                };
            }

            var myTagsBusinessObjectInfo = portal.ConfigurationInfo.BusinessObjectInfos[Constants.Common.Objects.MyTags.Id];
            yield return new MainMenuActionItemInfo
            {
                Key = myTagsBusinessObjectInfo.ID.ToString(),
                Image = portal.Images.GetImage(myTagsBusinessObjectInfo.PictureKey, new Size(32, 32), MatchingRule.BestMatch),
                Text = myTagsBusinessObjectInfo.CurrentCaption,
                Action = async i => await explorerController.CreateAndShowItem(myTagsBusinessObjectInfo.ID)
            };

            yield return new MainMenuActionItemInfo
            {
                Key = "ReleaseLicenseModules",
                Image = portal.Images.GetImage("certificate", new Size(32, 32), MatchingRule.BestMatch),
                Text = portal.Translation.GetTranslationText("ReleaseLicenseModules"),
                Action = ReleaseLicenseModules
            };

            // Checked at build time only, so a site controller that becomes enabled later adds no
            // entry until the menu is rebuilt.
            if (explorerController.UserCompanySiteController.GetEnabled())
            {
                yield return new MainMenuActionItemInfo
                {
                    Key = "ChangeUserCompanySite",
                    Image = this.portal.Images.GetImage("home", new Size(32, 32), MatchingRule.BestMatch),
                    Text = this.portal.Translation.GetTranslationText("ChangeUserCompanySite"),
                    Action = async i => await ChangeUserCompanySite(i, explorerController.UserCompanySiteController)
                };
            }
        }

        /// <summary>
        /// Runs in two phases. First it keeps leases for the objects of visible windowed items,
        /// then it releases modules. A failure in the first phase is only logged, so the release
        /// still runs. A failure in the release is wrapped in BW2Exception and propagates.
        /// </summary>
        private async Task ReleaseLicenseModules(IInteractive interactive)
        {
            try
            {
                // Null items and items without a business object are filtered out, so the ID
                // projection below never dereferences a null.
                var bis = portal.Application.BusinessItems().GetWindowedItems()
                    .Where(i => i != null && i.Visible && i.BusinessObject != null);
                var ids = bis.Select(i => i.BusinessObject.ID).ToList();
                ClientLicenseChecker.Instance.KeepLeasesForObjects(ids);
            }
            catch (Exception e)
            {
                this.portal.Trace.Log(e, "Failed to cleanup leased modules by visible business items");
            }

            try
            {
                ClientLicenseChecker.Instance.ReleaseModules(true, true);
            }
            catch (Exception ex)
            {
                throw new BW2Exception("Failed to force releasing license modules", ex);
            }
            
            // Nothing here is awaited. The completed task only keeps the async Task signature that
            // the menu action delegate expects, and the same holds for the other helpers below.
            await Task.CompletedTask;
        }

        private async Task ChangeUserCompanySite(IInteractive interactive, IUserCompanySiteController userCompanySiteController)
        {
            var view = await userCompanySiteController.GetView(interactive);
            view.ShowModal();
        }

        private async Task OpenHelp(IInteractive interactive)
        {
            // The help address comes from a registry constant. An empty value throws before
            // Process.Start, so nothing is launched.
            var helpUrl = Constants.Common.Registry.HelpUrl.Value;
            if (helpUrl.IsEmpty())
            {
                throw new ArgumentNullException("helpUrl", $"Portal online help url is invalid: [{helpUrl}]");
            }
            
            Process.Start(helpUrl);
            
            await Task.CompletedTask;
        }

        private async Task OpenSearch(IInteractive interactive, IExplorerController explorerController, ISearchController controller)
        {
            // The search view is shown with Show, unlike the company site view, which is shown
            // modally with ShowModal.
            controller.GetView(interactive, explorerController, portal.Translation.GetTranslationText("Search")).Show();
            
            await Task.CompletedTask;
        }

        private async Task OpenClientSettingsDialog(IExplorerController explorerController)
        {
            // If CreateItem returns anything other than a ClientSettingsDialog, nothing is shown
            // and no error is raised. The controller is assigned before Show so the dialog has it
            // when it opens.
            if (this.portal.CreateItem(Constants.Common.Objects.ClientSettings.Guid, false) is ClientSettingsDialog dlg)
            {
                dlg.ExplorerController = explorerController;
                dlg.Show(false);
            }
            
            await Task.CompletedTask;
        }

        private async Task ToggleAttendanceTimer(IInteractive interactive, IExplorerController explorerController)
        {
            // The state is re-read at click time instead of reusing the build-time value, so
            // repeated clicks alternate correctly. Any state other than Running, Stopped included,
            // leads to StartAttendanceTime.
            if(AttendanceService.GetEmployeeAttendanceTimeState() == EmployeeAttendanceTimeState.AttendanceTimerRunning)
            {
                AttendanceService.StopAttendanceTime();
            }
            else
            {
                AttendanceService.StartAttendanceTime();
            }
            
            await Task.CompletedTask;
        }
    }
}
