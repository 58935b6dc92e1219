/*
 * Shows expenses in a grid filtered by status, with a filter selector and a create button, and
 * opens an expense when its Text cell is left-clicked. Init stores the view info, reads the
 * settings once and hooks Load. OnLoad builds the grid, and GridViewInit adds the columns before
 * restoring a saved layout. LoadData fetches items for the current status and sets them as the
 * grid model. The grid layout round-trips through the settings as a UTF-8 string:
 * SaveWidgetSettings writes it and GridViewInit reads it back.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Grid;
using DevExpress.Utils;
using DevExpress.XtraBars;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    class MyExpensesDesktopItem : DesktopBaseItem<MyExpensesViewInfo>, IMyExpensesDesktopItem
    {
        private readonly IGridView gridView;
        /// <summary>
        /// Read once in Init; the status filter and SaveWidgetSettings both change this instance in
        /// place before it is handed back.
        /// </summary>
        MyExpensesSettingsInfo widgetSettings;

        public MyExpensesDesktopItem(IGridView gridView, ISkin skin) : base(skin)
        {
            this.gridView = gridView;
        }

        public void Init(MyExpensesViewInfo info)
        {
            this.info = info;
            this.widgetSettings = this.info.GetWidgetSettingsFunc();
            this.Load += OnLoad;
        }

        private void InitControl()
        {
            gridView.Init(skin, skin.FormSkin.BackColor, GridViewInit);

            var control = gridView.Control;
            control.Dock = DockStyle.Fill;
            control.Parent = this;
        }

        private void OnLoad(object sender, EventArgs e)
        {
            InitControl();
        }

        protected override async Task LoadData()
        {
            await info.BusinessItem.ExecuteAsInteractiveAsync(async (i) =>
            {
                // Reads the status held in widgetSettings, so reloading after the filter action
                // uses the new choice.
                var items = await info.GetItemsFunc(i, widgetSettings.SelectedStatus);

                var model = items;
                // Assigned through SafeInvoke, as the awaited fetch may finish off the control's
                // thread.
                this.SafeInvoke(c => { gridView.Model = model; });
            });
        }

        private void GridViewInit()
        {
            gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = info.DateColCaption },
                FieldName = "Date",
                DisplayFormat = new DisplayFormatInfo() { FormatTypeName = FormatType.DateTime.ToString(), FormatString = "dd.MM.yyyy" }
            });

            gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo() { Text = info.TextColCaption },
                FieldName = "Text",
                ColumnFont = info.ColLinkFont
            });

            gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo() { Text = info.AmoutColCaption },
                FieldName = "ExpenseAmount",
                CustomUnboundColumnDataFunc = info.ExpenseAmounColDataFunc,
                HorizontalAlignment = HorzAlignment.Far
            });

            gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo() { Text = info.CurrencyColCaption },
                FieldName = "ExpenseCurrency"
            });

            // A null or empty saved layout skips the restore and leaves the columns as just added;
            // restoring after AddColumn lets the saved layout apply to those columns.
            if (!string.IsNullOrEmpty(widgetSettings.GridLayout))
            {
                using (var str = new MemoryStream(Encoding.UTF8.GetBytes(widgetSettings.GridLayout)))
                {
                    gridView.TryRestoreLayoutFromStream(str);
                }
            }

            gridView.DisableGrouping();

            gridView.AddRowCellClickAction("Text", async (button, clicks, dataRow) =>
            {
                // Only left clicks on the Text column open an expense; right and middle clicks are
                // ignored.
                if (button != MouseButtons.Left)
                {
                    return;
                }

                // Opens the first selected row; with no selection, null is passed to
                // OpenItemAction.
                var selectedItem = gridView.GetSelected().ToList().FirstOrDefault() as MyExpensesItemInfo;
                await info.BusinessItem.ExecuteAsInteractiveAsync(async (i) =>
                {
                    await info.OpenItemAction(i, selectedItem);
                });
            });
        }

        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            var selectionItems = info.FilterStatusCaptions.Select(i => new DesktopItemActionSelectionItemInfo<ExpensesWidgetFilter>
            {
                Value = i.Key,
                Text = i.Value.Text,
                Image = i.Value.Image
            }).ToArray();

            yield return new DesktopItemActionSelectionInfo
            {
                Items = selectionItems,
                SelectedItem = selectionItems.First((i) => i.Value == widgetSettings.SelectedStatus),
                Action = async (s, item) =>
                {
                    // Changes the shared settings in place before reloading, so the new status is
                    // also what SaveWidgetSettings later stores.
                    widgetSettings.SelectedStatus = (s as DesktopItemActionSelectionItemInfo<ExpensesWidgetFilter>).Value;

                    await LoadData();
                },
                Image = info.FilterIcon
            };

            yield return new DesktopItemActionButtonInfo
            {
                Image = info.CreateExpensesCaption.Image,
                Text = info.CreateExpensesCaption.Text,
                Action = async (s, e) =>
                {
                    await info.BusinessItem.ExecuteAsInteractiveAsync(async (i) =>
                    {
                        await info.CreateExpensesAction(i);
                    });
                }
            };
        }

        public void SaveWidgetSettings()
        {
            using (var str = new MemoryStream())
            {
                gridView.SaveLayoutToStream(str);
                // The layout bytes are decoded as UTF-8 so they can be stored as a string, and
                // GridViewInit encodes them back the same way before restoring.
                widgetSettings.GridLayout = Encoding.UTF8.GetString(str.ToArray());

                info.SaveWidgetSettingsAction(widgetSettings);
            }
        }
    }
}
