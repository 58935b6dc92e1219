/*
 * Base for grid-style previews: it builds the widget, hands grid construction, layout saving,
 * refresh and close to GridPreviewer, and stores the focused row in ItemDataProvider as an id and
 * boid pair. InitPreviewer must run before focus changes arrive, because it creates
 * ItemDataProvider, reads the grid layout and attaches the item-update handler. The widget's
 * settings text is kept in the user settings store under a key that each subclass supplies.
 * Subclasses must also set Widget and GridPreviewer before these members use them.
 */
using OblaTec.BW2Browser;
using Nortavex.Controls.ListOfItems.Grid;
using Nortavex.Controls.Preview.Activity;
using System;
using System.Drawing;
using System.Data;
using System.Threading.Tasks;
using System.Windows.Forms;
using static Nortavex.Business.Constants.Organization;
using Nortavex.Business.Preview.Activity;
using Nortavex.ObjectModel;
using Nortavex.Previews;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using Nortavex.Utils;
using Info = Nortavex.Business.Constants.Info;

namespace Nortavex.Business.Preview
{
    public abstract class GridPreviewerBase : PreviewerBase<object, IGridWidget, ViewCustomInfo>, IWidgetController
    {
        protected const int PictureColumnSize = 27;

        /// <summary>
        /// GetUserSettings and SaveUserSettings read and write the widget's settings string under
        /// this key.
        /// </summary>
        protected abstract string WidgetUserSettingsKey { get; }
        protected abstract string ItemIdFieldName { get; }
        protected abstract string ItemBoidFieldName { get; }
        protected abstract Info ObjectInfo { get; }

        /// <summary>
        /// Assigned in InitPreviewer, so ChangeFocusedItem and OnItemEventUpdated fail with a null
        /// reference if they run before it.
        /// </summary>
        internal DataProviderBase ItemDataProvider { get; set; }
        protected IGridWidget Widget { get; set; }
        protected IGridPreviewer GridPreviewer { get; set; }
        protected GridLayoutInfo Layout { get; private set; }

        /// <summary>
        /// A row that is not a DataRowView selects id 0 and boid 0, which clears the selection.
        /// </summary>
        public async Task ChangeFocusedItem(IInteractive interactive, object item)
        {
            // The row lookup and SetSelectedItem run on a thread-pool thread. The caller's await
            // completes only after the selection is stored.
            await Task.Run(() =>
            {
                long id = 0;
                long boid = 0;
                if (item is DataRowView dataRow)
                {
                    id = Convert.ToInt64(dataRow[ItemIdFieldName]);
                    boid = Convert.ToInt64(dataRow[ItemBoidFieldName]);
                }
                ItemDataProvider.SetSelectedItem(new ItemUniqueId(id, boid));
            });
        }

        protected abstract ViewGridInfo GetGridInfo();

        public IGridView GetGridView(Color backColor)
        {
            // The control returned here is discarded. The call comes first so the grid view is
            // requested only after the control is built with the given color.
            GridPreviewer.GetControl(backColor);
            return GridPreviewer.GetGridView();
        }

        public virtual Control GetPreviewControl(Color backColor)
        {
            return null;
        }

        public string GetUserSettings()
        {
            // Returns null when the key is absent, so callers can tell settings that were never
            // saved from a stored value.
            if (!DataProvider.UserSettings.KeyExists(WidgetUserSettingsKey)) return null;
            return DataProvider.UserSettings.GetString(WidgetUserSettingsKey);
        }

        /// <summary>
        /// An empty value removes the key, but it is still written back afterwards.
        /// </summary>
        public void SaveUserSettings(string userSettingsValue)
        {
            if (userSettingsValue.IsEmpty() && DataProvider.UserSettings.KeyExists(WidgetUserSettingsKey))
            {
                DataProvider.UserSettings.RemoveValue(WidgetUserSettingsKey);
            }

            DataProvider.UserSettings.SetValue(WidgetUserSettingsKey, userSettingsValue);
            DataProvider.UserSettings.Write();
        }

        protected override async Task<object> GetModel()
        {
            // The model is always null.
            return await System.Threading.Tasks.Task.FromResult<object>(null);
        }

        protected override IGridWidget CreateViewControl(Color backColor)
        {
            // Widget must already be set by the subclass. Init receives this instance, which
            // implements IWidgetController.
            Widget.Init(backColor, this);
            return Widget;
        }

        protected override void InitPreviewer()
        {
            // Without a custom layout, the link condition 1 = 0 matches no rows, so the grid
            // starts empty.
            Layout = ViewType.CustomLayoutInfo != null
                ? XmlSerializationExtensions.Deserialize<GridLayoutInfo>(ViewType.CustomLayoutInfo.OuterXml)
                : new GridLayoutInfo
                {
                    LinkCondition = " 1 = 0 "
                };

            // The grid definition comes from the subclass's GetGridInfo, while caption, image and
            // name come from Preview.
            GridPreviewer.Init(DataProvider, new PreviewInfo
            {
                CaptionKey = Preview.CaptionKey,
                ImageName = Preview.ImageName,
                Name = Preview.Name,
                ViewType = GetGridInfo()
            });

            // The handler is attached here and detached in OnClose. Both must stay paired, or the
            // closed previewer keeps receiving events.
            DataProvider.Portal.Application.ItemEventUpdated += OnItemEventUpdated;
            ItemDataProvider = new GridDataProvider(DataProvider);
        }

        protected virtual void OnItemEventUpdated(ItemEventArgs e)
        {
            var focusedId = ItemDataProvider.SelectedItem.Id;
            var updatedId = e.ItemId.Id;
        }

        public override void OnClose()
        {
            // The handler is detached first, so update events stop before the grid previewer and
            // the base are closed.
            DataProvider.Portal.Application.ItemEventUpdated -= OnItemEventUpdated;
            GridPreviewer.OnClose();
            base.OnClose();
        }

        public override void OnSaveLayout()
        {
            // The base layout is saved before the grid previewer saves its own.
            base.OnSaveLayout();
            GridPreviewer.OnSaveLayout();
        }

        public override async Task Refresh(bool isUpdated)
        {
            // The two refreshes run one after the other. The grid previewer starts only after the
            // base refresh has completed, and never in parallel with it.
            await base.Refresh(isUpdated);
            await GridPreviewer.Refresh(isUpdated);
        }
    }
}
