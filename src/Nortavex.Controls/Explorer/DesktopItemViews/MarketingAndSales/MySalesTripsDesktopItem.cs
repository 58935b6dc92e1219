/*
 * Shows a desktop widget that lists sales trips as cards, with a date-range filter and per-card
 * actions, all driven by the delegates and captions in the view info. Init must run first: it
 * stores the view info, reads the saved widget settings and hooks Load, where the card control is
 * built and docked. LoadData fetches items through GetItemsFunc for the currently selected filter
 * and hands them to the card view. The widget's toolbar offers a filter selection, which updates
 * the settings and reloads, and a create button. SaveWidgetSettings hands the possibly changed
 * settings back to the caller.
 */
using OblaTec.BW2Browser;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraGrid.Views.Layout.Events;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;
using OblaTec.BW2Browser.Skin;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using DevExpress.Utils;
using System.Collections;

namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    /// <summary>
    /// Row shown on one card; Name and Date are bound by the field names "Name" and "Date" given in
    /// CardViewInit.
    /// </summary>
    public class MySalesTripsItemInfo : DesktopBaseItemInfo
    {
        public string Name { get; set; }

        public DateTime Date { get; set; }
    }

    public class MySalesTripsViewInfo : DesktopItemViewInfo
    {
        public MySalesTripsViewInfo()
        {

        }

        public MySalesTripsViewInfo(IDesktopItem desktopItem,
                                                   NavigationItemInfo navigationItem) : base(desktopItem, navigationItem)
        {

        }

        public string SubjectCaption { get; set; }

        public string AnswersCount { get; set; }

        public IDictionary<DateRangeFilter, CaptionInfo> FilterCaptions { get; set; }

        /// <summary>
        /// Called by LoadData with the interactive context and the filter currently held in the
        /// widget settings.
        /// </summary>
        public Func<IInteractive, DateRangeFilter, Task<ICollection<MySalesTripsItemInfo>>> GetItemsFunc { get; set; }

        /// <summary>
        /// Each key supplies the text and image of one entry in the card's action combobox, and
        /// each value is run with the focused card's item when that entry is picked.
        /// </summary>
        public IDictionary<CaptionInfo, Func<IInteractive, MySalesTripsItemInfo, Task>> ItemActions { get; set; }

        public CaptionInfo CreateSalesTripCaption { get; set; }

        public Func<IInteractive, Task> CreateSalesTripAction { get; set; }

        public Func<IInteractive, MySalesTripsItemInfo, Task> OpenItemAction { get; set; }

        public Image FilterIcon { get; set; }

        public Image ContextButtonImage { get; set; }

        public Action<MySalesTripsSettingsInfo> SaveWidgetSettingsAction { get; set; }

        /// <summary>
        /// Called once in Init; its result is dereferenced later without a null check, so it must
        /// return an instance.
        /// </summary>
        public Func<MySalesTripsSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }

    class MySalesTripsDesktopItem : DesktopBaseItem<MySalesTripsViewInfo>, IMySalesTripsDesktopItem
    {
        /// <summary>
        /// Holds the selected date-range filter, which the filter action changes and
        /// SaveWidgetSettings persists.
        /// </summary>
        private MySalesTripsSettingsInfo widgetSettings;
        private readonly CardView cardView;

        public MySalesTripsDesktopItem(ICardView cardView, ISkin skin) :
            base(skin)
        {
            // Kept as the concrete CardView because this class uses its Control and View members.
            this.cardView = cardView as CardView;
        }

        public void Init(MySalesTripsViewInfo info)
        {
            this.info = info;

            // Settings are read here, before Load, because LoadData and GetDesktopItemActions both
            // read SelectedDateRangeFilter.
            this.widgetSettings = this.info.GetWidgetSettingsFunc();

            this.Load += this.OnLoad;
        }

        private void InitControl()
        {
            this.cardView.Init(this.skin, this.skin.FormSkin.BackColor, this.CardViewInit);

            var cardViewControl = this.cardView.Control;
            cardViewControl.Dock = DockStyle.Fill;
            cardViewControl.Parent = this;

            WidgetsHelper.SetCardViewDefaultSettings(this.cardView);

            foreach (LayoutViewColumn column in cardView.View.Columns)
            {
                // Only columns with an editor stay editable, so the action combobox can open while
                // the Name and Date fields stay read-only.
                column.OptionsColumn.AllowEdit = column.ColumnEdit != null;
                column.LayoutViewField.TextVisible = false;
            }

            this.cardView.View.CardClick += (s, e) =>
            {
                // A single click only focuses the card; a double click (Clicks of 2 or more) opens
                // it.
                if (e.Clicks < 2)
                {
                    return;
                }

                this.OpenItemInfo();
            };
        }

        private async void OpenItemInfo()
        {
            // The item is whichever row is focused when the handler runs.
            var item = this.cardView.View.GetFocusedRow() as MySalesTripsItemInfo;
            await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i => await this.info.OpenItemAction(i, item));
        }

        void OnLoad(object sender, EventArgs e)
        {
            this.InitControl();
        }

        protected async override Task LoadData()
        {
            await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
            {
                // The filter comes from the settings, so after the filter action changes it, the
                // reload returns a different set.
                var items = await this.info.GetItemsFunc(i, this.widgetSettings.SelectedDateRangeFilter);
  
                // Model is assigned through SafeInvoke so that the grid is updated via the control
                // rather than directly inside the async callback.
                this.SafeInvoke(c =>
                {
                    this.cardView.Model = items;
                });
            });
        }
        
        private void CardViewInit()
        {
            // Added first so it becomes Columns[0], which is later turned into the action button;
            // its unbound value is always an empty string, so only the button is visible.
            this.cardView.AddColumn(new AddColumnInfo()
            {
                Caption = new ColumnCaptionInfo
                {
                    Text = string.Empty
                },
                FieldName = "ServiceAction",
                FontStyleName = FontStyle.Bold.ToString(),
                CustomUnboundColumnDataFunc = x => string.Empty
            });

            // Added second, so it is Columns[1], the field the action button is placed beside.
            this.cardView.AddColumn(new AddColumnInfo()
            {
                Caption = new ColumnCaptionInfo
                {
                    Text = string.Empty
                },
                FieldName = "Name",
            });

            this.cardView.AddColumn(new AddColumnInfo()
            {
                Caption = new ColumnCaptionInfo
                {
                    Text = string.Empty
                },
                FieldName = "Date",
                DisplayFormat = new DisplayFormatInfo
                {
                    FormatTypeName = DevExpress.Utils.FormatType.DateTime.ToString(),
                    FormatString = "dd.MM.yyyy"
                }
            });

            this.cardView.View.OptionsView.FocusRectStyle = FocusRectStyle.None;

            // An image combobox with its text editor disabled works as a drop-down menu of item
            // actions.
            var buttonEdit = new RepositoryItemImageComboBox();
            var imageCollection = new ImageCollection();
            buttonEdit.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
            buttonEdit.LookAndFeel.UseDefaultLookAndFeel = false;
            buttonEdit.SmallImages = imageCollection;
            buttonEdit.TextEditStyle = TextEditStyles.DisableTextEditor;
            buttonEdit.BorderStyle = BorderStyles.NoBorder;
            buttonEdit.ButtonsStyle = BorderStyles.NoBorder;

            // Each entry's value is the action delegate itself. Resetting NewValue to null leaves
            // the cell without a selection, so the same action can be picked again, and the
            // delegate then runs against the focused card's item.
            buttonEdit.EditValueChanging += async (s, e) =>
            {
                var action = e.NewValue as Func<IInteractive, MySalesTripsItemInfo, Task>;
                var item = this.cardView.View.GetFocusedRow() as MySalesTripsItemInfo;
                e.NewValue = null;
                await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i => await action(i, item));
            };

            // The index ties each combobox entry to the image added at the same position; for
            // example, the third action gets image index 2, which is the third image added.
            var index = 0;
            foreach (var itemAction in this.info.ItemActions)
            {
                buttonEdit.Items.Add(itemAction.Key.Text, itemAction.Value, index);
                imageCollection.AddImage(itemAction.Key.Image);
                index++;
            }

            this.cardView.View.GridControl.RepositoryItems.Add(buttonEdit);

            // The first button is the combobox's drop-down button. It is made transparent in both
            // normal and pressed states and shows ContextButtonImage as a glyph.
            var edit = buttonEdit.Buttons[0];
            edit.Appearance.BackColor = Color.Transparent;
            edit.Appearance.BackColor2 = Color.Transparent;
            edit.Appearance.BorderColor = Color.Transparent;
            edit.Appearance.Options.UseBackColor = true;
            edit.Appearance.Options.UseBorderColor = true;
            edit.AppearancePressed.BackColor = Color.Transparent;
            edit.AppearancePressed.BackColor2 = Color.Transparent;
            edit.AppearancePressed.BorderColor = Color.Transparent;
            edit.AppearancePressed.Options.UseBackColor = true;
            edit.AppearancePressed.Options.UseBorderColor = true;
            edit.Kind = ButtonPredefines.Glyph;
            edit.ImageOptions.Image = this.info.ContextButtonImage;

            // Index 0 is the ServiceAction column because CardViewInit adds it first.
            var iconColumn = this.cardView.View.Columns[0];
            iconColumn.ColumnEdit = buttonEdit;
            iconColumn.LayoutViewField.SizeConstraintsType = SizeConstraintsType.Custom;
            iconColumn.LayoutViewField.MinSize = new Size(20, 20);
            iconColumn.ShowButtonMode = ShowButtonModeEnum.ShowAlways;
            iconColumn.AppearanceCell.BackColor = Color.Transparent;
            iconColumn.AppearanceCell.BackColor2 = Color.Transparent;
            iconColumn.AppearanceCell.BorderColor = Color.Transparent;
            iconColumn.LayoutViewField.TextVisible = false;

            var nameColumn = this.cardView.View.Columns[1];
            // Moves the action button's field to the left of the Name field on each card.
            iconColumn.LayoutViewField.Move(nameColumn.LayoutViewField, InsertType.Left);
        }

        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            // Builds one selectable entry per FilterCaptions pair, keyed by its DateRangeFilter.
            var filterActions = this.info.FilterCaptions.Select(i => new DesktopItemActionSelectionItemInfo<DateRangeFilter>()
            {
                Value = i.Key,
                Text = i.Value.Text,
                Image = i.Value.Image
            }).ToArray();

            // The actions are yielded lazily, so this code runs only when the caller enumerates
            // the result.
            yield return new DesktopItemActionSelectionInfo()
            {
                Items = filterActions,
                SelectedItem = filterActions.First(i => i.Value == this.widgetSettings.SelectedDateRangeFilter),
                Action = async (s, item) =>
                {
                    // The chosen entry arrives as the sender. Its filter is stored before the
                    // reload so that LoadData queries with the new range.
                    this.widgetSettings.SelectedDateRangeFilter = (s as DesktopItemActionSelectionItemInfo<DateRangeFilter>).Value;
                    await this.LoadData();
                },
                Image = this.info.FilterIcon
            };

            // Runs CreateSalesTripAction inside the business item's interactive context.
            yield return new DesktopItemActionButtonInfo()
            {
                Image = this.info.CreateSalesTripCaption.Image,
                Text = this.info.CreateSalesTripCaption.Text,
                Action = async (s, e) => await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i => await this.info.CreateSalesTripAction(i))
            };
        }

        public void SaveWidgetSettings()
        {
            // Passes the current settings, including any filter chosen since Init, to the caller's
            // save delegate.
            this.info.SaveWidgetSettingsAction(this.widgetSettings);
        }
    }
}
