/*
 * Builds a docked preview panel and a matching ribbon page. The panel shows one previewer for each
 * configured preview that the current user may read, and the ribbon page has check items that show
 * or hide each panel. Init must run first: it reads the layout config, filters previews by
 * permission and creates each previewer through the factory. OnLayout creates the PreviewControl
 * and loads the panels, storing each previewer's panel id in the previewers dictionary, and
 * OnLayoutComplete then hooks the ribbon and refreshes. The dock layout is saved to user settings
 * once per layout, and a settings reset rebuilds panels and ribbon.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Forms;
using static OblaTec.BW2Browser.ImageCache;
using OblaTec.BW2Browser.Infos;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Preview;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using Nortavex.Previews.Models;
using Nortavex.Utils;

namespace Nortavex.Previews
{
    /// <summary>
    /// <see cref="IPreviewManager"/> impl.
    /// </summary>
    internal class PreviewManager : IPreviewManager
    {
        /// <summary>
        /// Key of the dock layout in user settings; ResetLayoutByDefault removes it so the next
        /// restore finds nothing stored.
        /// </summary>
        private const string UserSettingsKey = "PreviewUserSettings";

        /// <summary>
        /// Translation key for the ribbon page caption built in InitRibbonItems.
        /// </summary>
        private const string PreviewRibbonPageTextKey = "Widgets";

        /// <summary>
        /// Translation key for the caption of the ribbon group that holds the panel check items.
        /// </summary>
        private const string PreviewRibbonPageGroupTextKey = "Panels";

        private const string PreviewRibbonSelectPanelsItemKey = "Select Panels";

        /// <summary>
        /// Maps a view-type name to a previewer; Startup registers the implementations under those
        /// names.
        /// </summary>
        private readonly Func<string, IPreviewer> previewerFactory;

        private PreviewControl previewControl;

        private ControlContainer controlContainer;

        private IPreviewDataProvider dataProvider;

        /// <summary>
        /// Keys are the previewer instances; each value is set by LoadPreviews to the panel id
        /// returned by PreviewControl.AddPreview, and every panel call uses that id.
        /// </summary>
        private IDictionary<IPreviewer, Guid> previewers;

        private ICollection<LayoutTypeEnum> layoutTypes;

        private IRibbon ribbon;

        private IComponent previewPage;

        private IComponent panelsGroup;

        /// <summary>
        /// Filled by InitRibbonItems and emptied by ClearRibbonItems, so repeated ribbon refreshes
        /// do not stack duplicate items.
        /// </summary>
        private readonly ICollection<IComponent> panelCheckItems = new List<IComponent>();

        /// <summary>
        /// Lazy, so the error icon is only fetched the first time a panel refresh fails.
        /// </summary>
        private Lazy<Image> errorImage;

        /// <summary>
        /// Small icon per previewer, cached by LoadPreviews and reapplied on each PreviewRefresh.
        /// </summary>
        private readonly IDictionary<IPreviewer, Image> images = new Dictionary<IPreviewer, Image>();

        /// <summary>
        /// Seconds ReadItem waits before marking an item read; a value of zero or less turns read
        /// tracking off in Init.
        /// </summary>
        private readonly int readInterval = Business.Constants.Common.Registry.MarkItemAsReadAfterSeconds.Value;

        private bool isTrackReads;

        /// <summary>
        /// Initial panel height, passed to PreviewControl.Init.
        /// </summary>
        private int? height;

        /// <summary>
        /// Lets the form's closing event and OnClose both call SaveLayoutToUserSettings while the
        /// layout is written only once; OnLayoutComplete clears it again.
        /// </summary>
        private bool isLayoutSaved;

        #region ctor.

        public PreviewManager(Func<string, IPreviewer> previewerFactory) => this.previewerFactory = previewerFactory;

        #endregion

        #region IPreviewManager

        public IPreviewer this[string name] =>
        this.previewers.Keys.FirstOrDefault(i => i.Preview.Name == name);

        public ICollection<IPreviewer> GetPreviewers() => this.previewers.Keys.ToList();

        #endregion

        #region IPreview

        /// <summary>
        /// Must run before any other member, because the previewers dictionary and layoutTypes are
        /// only set here.
        /// </summary>
        public void Init(IPreviewDataProvider dataProvider)
        {
            this.dataProvider = dataProvider;
            var layout = dataProvider.GetLayoutConfig();

            this.InitLayoutTypes(layout);

            // For example, IsTrackReads true with an interval of 0 gives false, so ReadItem always
            // returns early.
            this.isTrackReads = layout.IsTrackReads && this.readInterval > 0;

            this.height = layout.Height;

            // A preview with no security group is always kept; otherwise the user needs Read
            // permission on that group. Each kept previewer is initialised before it goes into the
            // dictionary.
            this.previewers = layout.Previews
                                    .Where(i => !i.SecurityGroupGuid.HasValue
                                                || this.dataProvider
                                                       .Portal.User
                                                       .HasPermission(i.SecurityGroupGuid.Value.ToString(), ItemPermission.Read))
                                    .Select(i =>
                                            {
                                                var previewer = this.GetPreviewer(i);
                                                previewer.Init(this.dataProvider, i);
                                                return previewer;
                                            })
                                    .ToDictionary(k => k, v => new Guid());

            // Removed again in OnClose.
            this.dataProvider.UserSettings.OnReset += this.ResetLayoutByDefault;
        }

        private void InitLayoutTypes(LayoutInfo layout)
        {
            if (layout == null)
                throw new ArgumentNullException(nameof(layout));

            // With no configured types, previews appear only in the ExplorerPlus and ExplorerView
            // layouts.
            if (layout.Types.IsEmpty())
                this.layoutTypes = new List<LayoutTypeEnum> {LayoutTypeEnum.ExplorerPlus, LayoutTypeEnum.ExplorerView};
            else
                this.layoutTypes = layout.Types;
        }

        /// <summary>
        /// Custom views resolve by their own Name; every other view resolves by its class name,
        /// e.g. a ViewGridInfo resolves to the previewer registered as "ViewGridInfo".
        /// </summary>
        private IPreviewer GetPreviewer(PreviewInfo preview) =>
        this.previewerFactory(preview.ViewType is ViewCustomInfo ? (preview.ViewType as ViewCustomInfo).Name : preview.ViewType.GetType().Name);

        /// <summary>
        /// Does nothing unless a live PreviewControl exists. The layout is saved before the control
        /// is closed and disposed, because saving reads the dock layout from the control.
        /// </summary>
        public void OnClose(ref bool cancel)
        {
            if (this.previewControl == null || this.previewControl.IsDisposed)
                return;

            this.SaveLayoutToUserSettings();

            foreach (var i in this.previewers.Keys)
                i.OnClose();

            // Removes the ribbon items and unsubscribes, so a later ribbon refresh no longer
            // rebuilds items for this manager.
            this.ClearRibbonItems(this.ribbon);
            if (this.ribbon != null)
                this.ribbon.OnRefresh -= this.InitRibbonItems;

            // The form is looked up while the control is still undisposed, so the closing handler
            // can be detached.
            var form = this.previewControl.FindForm();
            if (form != null)
                form.FormClosing -= this.FormClosing;

            this.previewControl.Close();
            this.previewControl.Dispose();

            this.dataProvider.UserSettings.OnReset -= this.ResetLayoutByDefault;

            this.controlContainer = null;
        }

        /// <summary>
        /// Each previewer saves its own state first, then the dock layout is written as a stream
        /// under UserSettingsKey.
        /// </summary>
        private void SaveLayoutToUserSettings()
        {
            if (this.isLayoutSaved || this.previewControl == null || this.previewControl.IsDisposed)
                return;

            foreach (var previewer in this.previewers.Keys)
                previewer.OnSaveLayout();

            this.dataProvider
                .UserSettings
                .SaveUserSetting(PreviewManager.UserSettingsKey, stream => this.previewControl.SaveLayoutToStream(stream));

            this.isLayoutSaved = true;
        }

        /// <summary>
        /// Builds the panel only for layout types accepted in InitLayoutTypes and only when at
        /// least one previewer passed the permission filter.
        /// </summary>
        public void OnLayout(LayoutTypeEnum layoutType)
        {
            if (!this.layoutTypes.Contains(layoutType))
                return;

            if (this.previewers.IsEmpty())
                return;

            this.errorImage = new Lazy<Image>(() => this.dataProvider.Portal.Images.GetImage(@"ServerLog_Type_3", new Size(16, 16),
                                                                                              MatchingRule.Exact));

            this.previewControl = new PreviewControl();
            // The panel is placed in the container of the host's first control, and that container
            // is kept for the previewers' background color.
            var control = this.dataProvider.Host.GetControls().First();
            this.controlContainer = control.Container;
            this.previewControl.Init(control.Container.WinControl, this.height);
            this.previewControl.FindForm().FormClosing += this.FormClosing;

            // dock layout
            this.RestoreLayoutFromUserSettings();

            // previews
            this.LoadPreviews();
        }

        /// <summary>
        /// Saves the layout while the form is still alive; the isLayoutSaved flag keeps the later
        /// OnClose call from saving again.
        /// </summary>
        private void FormClosing(object sender, FormClosingEventArgs e)
        {
            if ((sender as Form).IsDisposed)
                return;

            this.SaveLayoutToUserSettings();
        }

        /// <summary>
        /// Subscribed to the ribbon's OnRefresh, so it runs on every refresh and first clears the
        /// items it added before.
        /// </summary>
        private void InitRibbonItems(IRibbon ribbon)
        {
            if (this.previewControl == null || this.previewControl.IsDisposed || this.previewControl.Disposing)
                return;

            if (ribbon == null)
                return;

            this.ClearRibbonItems(ribbon);

            // Ribbon changes are made through SafeInvoke on the ribbon's inner control.
            ribbon.GetInnerControl()
                  .SafeInvoke(c =>
                              {
                                  var previewPageCaption = this.dataProvider.Portal.Translation.GetTranslationText(PreviewManager.PreviewRibbonPageTextKey);

                                  this.previewPage = ribbon.AddPage(previewPageCaption);

                                  var panelsGroupCaption = this.dataProvider.Portal.Translation.GetTranslationText(PreviewManager.PreviewRibbonPageGroupTextKey);

                                  this.panelsGroup = ribbon.AddPageGroup(this.previewPage, panelsGroupCaption, false, false);

                                  foreach (var previewerItem in this.previewers)
                                  {
                                      // The same image name gives a 16 px small and a 32 px large
                                      // icon; with no name both are null.
                                      var image = previewerItem.Key.Preview.ImageName.IsEmpty() ? null : this.dataProvider.Portal.Images.GetImage(previewerItem.Key.Preview.ImageName, new Size(16, 16), MatchingRule.Exact);
                                      var largeImage = previewerItem.Key.Preview.ImageName.IsEmpty() ? null : this.dataProvider.Portal.Images.GetImage(previewerItem.Key.Preview.ImageName, new Size(32, 32), MatchingRule.Exact);

                                      // Ticking or unticking the item shows or hides the panel
                                      // with that previewer's id.
                                      var barCheckItem = ribbon.AddBarCheckItem(this.panelsGroup,
                                                                                this.previewControl.GetPreviewCaption(previewerItem.Value),
                                                                                v => this.previewControl.SetPrivewVisible(previewerItem.Value, v),
                                                                                image, largeImage);

                                      ribbon.SetBarCheckItemValue(barCheckItem, this.previewControl.GetPreviewVisible(previewerItem.Value));

                                      // Syncs the other way: when the panel's visibility changes,
                                      // for example when it is closed, the check item takes the
                                      // new value.
                                      this.previewControl.SetPrivewVisibleChangedAction(previewerItem.Value, () => ribbon.SetBarCheckItemValue(barCheckItem, this.previewControl.GetPreviewVisible(previewerItem.Value)));

                                      this.panelCheckItems.Add(barCheckItem);
                                  }
                              });
        }

        private void ClearRibbonItems(IRibbon ribbon)
        {
            if (this.previewControl == null || ribbon == null)
                return;

            ribbon.GetInnerControl()
                  .SafeInvoke(c =>
                              {
                                  if (!this.panelCheckItems.IsEmpty())
                                      foreach (var i in this.panelCheckItems)
                                          ribbon.RemoveItem(i);

                                  if (this.panelsGroup != null)
                                      ribbon.RemovePageGroup(this.panelsGroup);

                                  if (this.previewPage != null)
                                      ribbon.RemovePage(this.previewPage);
                              });

            // Cleared outside the invoked delegate, so the list is empty when this returns even if
            // the ribbon removal ran elsewhere.
            this.panelCheckItems.Clear();
        }

        /// <summary>
        /// The first delegate reads a stored layout stream; the second turns stored XML into a
        /// stream and yields null when there is no UserSettingsInfo or its DockLayout is empty.
        /// </summary>
        private void RestoreLayoutFromUserSettings()
        {
            this.dataProvider
                .UserSettings
                .LoadUserSetting(PreviewManager.UserSettingsKey,
                                 s => this.previewControl.RestoreLayoutFromStream(s),
                                 settingsXml =>
                                 {
                                     var config = settingsXml.Deserialize<UserSettingsInfo>();
                                     if (config == null || config.DockLayout.IsEmpty())
                                         return null;

                                     return config.DockLayout.GetStream();
                                 });
        }

        /// <summary>
        /// Adds one panel per previewer. The keys are copied first because the loop writes each
        /// panel id back into the dictionary.
        /// </summary>
        private void LoadPreviews()
        {
            if (this.previewControl == null)
                return;

            var baseColor = this.dataProvider.Portal.Application.CurrentStyle.Colors.BaseColor;

            foreach (var previewer in this.previewers.Keys.ToList())
            {
                // The caption is the translation of CaptionKey when one exists, otherwise the
                // preview Name; the id falls back to Name only when CaptionKey is null or empty.
                var caption = this.dataProvider.Portal.Translation.ContainsTranslation(previewer.Preview.CaptionKey) ? this.dataProvider.Portal.Translation.GetFieldCurrentCaption(previewer.Preview.CaptionKey) : previewer.Preview.Name;
                var id = string.IsNullOrEmpty(previewer.Preview.CaptionKey) ? previewer.Preview.Name : previewer.Preview.CaptionKey;
                var image = previewer.Preview.ImageName.IsEmpty() ? null : this.dataProvider.Portal.Images.GetImage(previewer.Preview.ImageName, new Size(16, 16), MatchingRule.Exact);
                this.images[previewer] = image;
                // The control is created through a delegate that AddPreview receives, and the
                // panel's own refresh callback always passes isUpdated false.
                var itemId = this.previewControl
                                 .AddPreview(id,
                                             caption,
                                             () => previewer.GetControl(this.controlContainer.Backcolor),
                                             baseColor,
                                             image,
                                             async c => await this.PreviewRefresh(previewer, c, false));

                this.previewers[previewer] = itemId;
            }
        }

        /// <summary>
        /// The stored setting is removed first, so the restore below loads nothing and the panels
        /// come back in their default layout before the ribbon is rebuilt and all visible panels
        /// refresh with isUpdated true.
        /// </summary>
        private void ResetLayoutByDefault()
        {
            this.dataProvider.UserSettings.RemoveValue(PreviewManager.UserSettingsKey);

            if (this.previewControl == null)
                return;

            this.previewControl.Clear();

            this.RestoreLayoutFromUserSettings();

            this.LoadPreviews();

            this.InitRibbonItems(this.ribbon);

            this.Refresh(true);
        }

        /// <summary>
        /// The ribbon comes from an explorer view when the host form is one, otherwise from the
        /// form host's toolbar when it is an IRibbon; with neither, no ribbon items are built.
        /// </summary>
        public void OnLayoutComplete()
        {
            if (this.previewControl == null || this.previewers.IsEmpty())
                return;

            var previewSession = this.dataProvider.Host.GetForm as IExplorerView;
            if (previewSession != null)
                this.ribbon = previewSession.GetRibbon();
            else
                this.ribbon = ((FormHost)this.dataProvider.Host.GetFormHost)?.ToolBar as IRibbon;

            if (this.ribbon != null)
                ribbon.OnRefresh += this.InitRibbonItems;

            // Re-arms saving for this newly built layout.
            this.isLayoutSaved = false;
            this.Refresh(false);
        }

        public void OnHide()
        {
        }

        /// <summary>
        /// Only visible panels refresh; they run at the same time and all finish before the
        /// selected item may be marked read.
        /// </summary>
        public async void Refresh(bool isUpdated)
        {
            if (this.previewControl == null || this.previewers.IsEmpty())
                return;

            var previewItemIds = this.previewers
                                     .Where(i => this.previewControl.GetPreviewVisible(i.Value))
                                     .Select(i => new {id = i.Value, previewer = i.Key})
                                     .ToList();

            if (previewItemIds.IsEmpty())
                return;

            await Task.WhenAll(previewItemIds.Select(async i => await this.PreviewRefresh(i.previewer, i.id, isUpdated)).ToList());
            var selectedItem = this.dataProvider.SelectedItem;
            await this.ReadItem(selectedItem);
        }

        /// <summary>
        /// Shows the previewer's icon, awaits its refresh, then scrolls the panel to the start. Any
        /// exception puts the error icon on the panel and is logged with the preview name,
        /// previewer type and isUpdated value.
        /// </summary>
        private async Task PreviewRefresh(IPreviewer previewer, Guid id, bool isUpdated)
        {
            if (this.previewControl == null || previewer == null)
                return;

            try
            {
                var image = this.images[previewer];
                this.previewControl?.SafeInvoke(c => c.SetPreviewView(id, image), isAsync: false);

                await previewer?.Refresh(isUpdated);

                this.previewControl.ResetPreviewScrollPosition(id);
            }
            catch (Exception e)
            {
                this.previewControl?.SafeInvoke(c => c.SetPreviewView(id, this.errorImage.Value, false), isAsync: false);

                var ctx = new LogContextInfo
                          {Code = previewer?.Preview?.Name, SourceType = previewer.GetType().FullName, EventName = "PreviewRefresh", Message = $"{nameof(isUpdated)}:{isUpdated}"};

                this.dataProvider.PreviewTrace.Error1(e, ctx.Serialize(true));
            }
        }

        /// <summary>
        /// Mark item as Read.
        /// </summary>
        private async Task ReadItem(ItemUniqueId selectedItem)
        {
            // An Id of 0 means no item is selected. The item's business object must exist in the
            // configuration and have TrackReads on, and the portal indexer must not already report
            // the item as read.
            if (selectedItem.Id == 0 || !this.isTrackReads || this.dataProvider.IsClosed)
                return;

            if (!this.dataProvider.Portal.ConfigurationInfo.BusinessObjectInfos.Exists(selectedItem.Boid) ||
                !this.dataProvider.Portal.ConfigurationInfo.BusinessObjectInfos[selectedItem.Boid].TrackReads)
                return;

            if (this.dataProvider.Portal[selectedItem.Id])
                return;

            // For example, with an interval of 5 the item is marked read only if it is still
            // selected and still unread 5 seconds later; selecting another item during the wait
            // cancels it.
            await Task.Delay(TimeSpan.FromSeconds(this.readInterval));

            if (this.dataProvider.IsClosed)
                return;

            // record is in read status
            if (this.dataProvider.SelectedItem.Id != selectedItem.Id || this.dataProvider.Portal[selectedItem.Id])
                return;

            this.dataProvider.Portal[selectedItem.Id] = true;

            await this.dataProvider.OnAfterReadAction(selectedItem);
        }

        #endregion
    }
}
