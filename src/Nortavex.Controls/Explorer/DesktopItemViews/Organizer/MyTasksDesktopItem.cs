/*
 * Shows activity items as cards in a desktop widget and routes user actions to delegates from
 * MyTasksViewInfo. Init must run first: it stores the view info, reads the widget settings once
 * and defers building the card view to the Load event. LoadData fetches items for the saved date
 * range and replaces the card model. Opening, creating and per-item actions all run inside
 * BusinessItem.ExecuteAsInteractiveAsync. GetDesktopItemActions exposes a range selector and a
 * create button; changing the range updates only the in-memory settings until SaveWidgetSettings
 * passes them back.
 */
using OblaTec.BW2Browser;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Layout.Events;
using DevExpress.XtraLayout;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;
using System;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer {
    internal class MyTasksDesktopItem : DesktopBaseItem<MyTasksViewInfo>, IMyTasksDesktopItem {

        /// <summary>
        /// Concrete card view obtained from the injected ICardView. Its View, Control and Model
        /// members are used directly.
        /// </summary>
        private readonly CardView cardView;
        /// <summary>
        /// Read once in Init and mutated by the range selector. The same instance is later handed
        /// to SaveWidgetSettingsAction.
        /// </summary>
        private MyTasksSettingsInfo widgetSettings;

        public MyTasksDesktopItem(ICardView cardView, OblaTec.BW2Browser.Skin.ISkin skin) : base(skin) {
            this.cardView = cardView as CardView;
        }

        public void Init(MyTasksViewInfo info) {
            this.info = info;
            widgetSettings = this.info.GetWidgetSettingsFunc();
            this.Load += OnLoad;
        }

        private void InitControl() {
            // CardViewInit is passed as the callback that defines the columns and the action
            // editor.
            this.cardView.Init(skin, skin.FormSkin.BackColor, this.CardViewInit);
            Control cardViewControl = this.cardView.Control;
            cardViewControl.Dock = DockStyle.Fill;
            cardViewControl.Parent = this;

            WidgetsHelper.SetCardViewDefaultSettings(this.cardView);
            this.cardView.View.FieldValueClick += this.View_FieldValueClick;

            // Only columns with an in-place editor, such as the action combo column, allow
            // editing. Field captions are hidden on every card.
            foreach (LayoutViewColumn col in this.cardView.View.Columns) {
                col.OptionsColumn.AllowEdit = col.ColumnEdit != null;
                col.LayoutViewField.TextVisible = false;
            }

            this.cardView.View.CardClick += async (s, e) => {
                // Single clicks only focus a card; a double click (Clicks of 2 or more) opens it.
                if (e.Clicks < 2)
                    return;

                await OpenItemInfo();
            };
        }

        private async Task OpenItemInfo() {
            // The focused row may be null or not an activity item; the value is passed to
            // OpenItemAction as it is.
            var item = cardView.View.GetFocusedRow() as MyActivityItemInfo;

            await info.BusinessItem.ExecuteAsInteractiveAsync(async i => {
                await info.OpenItemAction(i, item);
            });
        }

        private void OnLoad(object sender, EventArgs e) {
            InitControl();
        }

        protected override async Task LoadData() {

            await info.BusinessItem.ExecuteAsInteractiveAsync(async i => {
                // Uses the currently selected range, so after a range change the reload shows only
                // that range's items.
                var items = await info.GetItemsFunc(i, widgetSettings.SelectedRangeValue);
                this.SafeInvoke(c => {
                    this.cardView.Model = items;
                }, true);
            });
        }

        private void CardViewInit() {
            // Column order matters: CardViewInit later fetches this action column as Columns[0]
            // and the subject column as Columns[1]. This column is unbound and always returns an
            // empty string; it only hosts the action button.
            cardView.AddColumn(new AddColumnInfo() {
                Caption = new ColumnCaptionInfo() { Text = string.Empty },
                FieldName = "ServiceAction",
                FontStyleName = FontStyle.Bold.ToString(),
                CustomUnboundColumnDataFunc = (x) => {
                    return string.Empty;
                }
            });

            cardView.AddColumn(new AddColumnInfo() {
                Caption = new ColumnCaptionInfo() { Text = info.SubjectCaption },
                FieldName = "Subject",
                FontStyleName = FontStyle.Bold.ToString(),
            });

            cardView.AddColumn(new AddColumnInfo() {
                Caption = new ColumnCaptionInfo() { Text = info.StartCaption },
                FieldName = "Start"
            });

            cardView.AddColumn(new AddColumnInfo() {
                Caption = new ColumnCaptionInfo() { Text = info.EndCaption },
                FieldName = "End"
            });

            this.cardView.View.OptionsView.FocusRectStyle = DevExpress.XtraGrid.Views.Layout.FocusRectStyle.CardFocusBorder;

            RepositoryItemImageComboBox cb = new DevExpress.XtraEditors.Repository.RepositoryItemImageComboBox();
            ImageCollection images = new ImageCollection();
            cb.LookAndFeel.Style = LookAndFeelStyle.UltraFlat;
            cb.LookAndFeel.UseDefaultLookAndFeel = false;
            cb.SmallImages = images;
            cb.TextEditStyle = TextEditStyles.DisableTextEditor;
            cb.BorderStyle = BorderStyles.NoBorder;
            cb.ButtonsStyle = BorderStyles.NoBorder;

            // Each combo item's value is an action delegate. NewValue is reset to null so the cell
            // never keeps a selection and the same action can be chosen again. The chosen delegate
            // then runs on the focused item.
            cb.EditValueChanging += async (s, e) => {
                var action = e.NewValue as Func<IInteractive, MyActivityItemInfo, Task>;
                var item = cardView.View.GetFocusedRow() as MyActivityItemInfo;

                e.NewValue = null;

                await info.BusinessItem.ExecuteAsInteractiveAsync(async i => {
                    await action(i, item);
                });
            };

            int counter = 0;

            // The image index passed with each item equals the position of its image in the
            // collection. With three actions, items get indices 0, 1 and 2, matching the order the
            // images were added.
            foreach (var kv in info.ItemActions) {
                cb.Items.Add(kv.Key.Text, kv.Value, counter);
                images.AddImage(kv.Key.Image);
                counter++;
            }

            cardView.View.GridControl.RepositoryItems.Add(cb);
            // The combo's default drop-down button is made transparent and given
            // ContextButtonImage, so the cell shows only an icon.
            var bt = cb.Buttons[0];

            bt.Appearance.BackColor = Color.Transparent;
            bt.Appearance.BackColor2 = Color.Transparent;
            bt.Appearance.BorderColor = Color.Transparent;
            bt.Appearance.Options.UseBackColor = true;
            bt.Appearance.Options.UseBorderColor = true;
            bt.AppearancePressed.BackColor = Color.Transparent;
            bt.AppearancePressed.BackColor2 = Color.Transparent;
            bt.AppearancePressed.BorderColor = Color.Transparent;
            bt.AppearancePressed.Options.UseBackColor = true;
            bt.AppearancePressed.Options.UseBorderColor = true;
            bt.Kind = ButtonPredefines.Glyph;
            bt.ImageOptions.Image = info.ContextButtonImage;
            LayoutViewColumn bonusCol = cardView.View.Columns[0];

            bonusCol.ColumnEdit = cb;
            bonusCol.LayoutViewField.SizeConstraintsType = SizeConstraintsType.Custom;
            bonusCol.LayoutViewField.MinSize = new System.Drawing.Size(20, 20);
            // ShowAlways keeps the icon visible on every card, not only on the focused one.
            bonusCol.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowAlways;
            bonusCol.AppearanceCell.BackColor = Color.Transparent;
            bonusCol.AppearanceCell.BackColor2 = Color.Transparent;
            bonusCol.AppearanceCell.BorderColor = Color.Transparent;
            bonusCol.LayoutViewField.TextVisible = false;

            var titleCol = cardView.View.Columns[1];
            // Places the action field inside the subject field's layout area, to its right.
            bonusCol.LayoutViewField.Move(titleCol.LayoutViewField, DevExpress.XtraLayout.Utils.InsertType.Right, DevExpress.XtraLayout.Utils.MoveType.Inside);
        }

        private async void View_FieldValueClick(object sender, FieldValueClickEventArgs e) {
            // A single click on the subject value opens the item, in addition to double-clicking
            // the card.
            if (e.Column.FieldName == "Subject") {
                await OpenItemInfo();
            }
        }

        /// <summary>
        /// Iterator: both actions are built lazily, each time the result is enumerated.
        /// </summary>
        public System.Collections.Generic.IEnumerable<DesktopItemActionInfo> GetDesktopItemActions() {

            var rangeItems = from i in info.FilterCaptions
                             select new DesktopItemActionSelectionItemInfo<FiltersKind.DateRangeFilter>() {
                                 Value = i.Key,
                                 Text = i.Value.Text,
                                 Image = i.Value.Image
                             };

            // Materialized once so that SelectedItem is one of the same objects listed in Items.
            // Re-enumerating the query would create new instances.
            var items = rangeItems.ToArray();

            yield return new DesktopItemActionSelectionInfo() {
                Items = items,
                SelectedItem = items.First(i => i.Value == widgetSettings.SelectedRangeValue),
                Action = async (s, item) => {
                    // Changes only the in-memory settings; they persist only when
                    // SaveWidgetSettings is called.
                    widgetSettings.SelectedRangeValue = (s as DesktopItemActionSelectionItemInfo<FiltersKind.DateRangeFilter>).Value;
                    await LoadData();
                },
                Image = info.FilterIcon
            };

            yield return new DesktopItemActionButtonInfo() {
                Image = info.CreateTaskCaption.Image,
                Text = info.CreateTaskCaption.Text,
                Action = async (s, e) => {
                    await info.BusinessItem.ExecuteAsInteractiveAsync(async i => {
                        await info.CreateTaskAction(i);
                    });
                }
            };
        }

        public void SaveWidgetSettings() {
            this.info.SaveWidgetSettingsAction(this.widgetSettings);
        }

    }
}
