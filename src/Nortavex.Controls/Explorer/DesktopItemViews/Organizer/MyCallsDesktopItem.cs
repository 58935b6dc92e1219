/*
 * Shows a list of calls as cards and lets the user filter them by date range, open one, create
 * one, or run a per-call action from a dropdown on each card. Init must run first: it keeps the
 * view info, reads the widget settings once and hooks Load. The Load handler builds the card view
 * and its columns through CardViewInit. LoadData fetches items for the current range and hands
 * them to the view as its model. The filter action from GetDesktopItemActions changes the same
 * settings object in place and reloads, and SaveWidgetSettings passes that object back out.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;
using DevExpress.Utils;
using DevExpress.XtraBars;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraGrid.Views.Layout.Events;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using System.Linq;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    class MyCallsDesktopItem : DesktopBaseItem<MyCallsViewInfo>, IMyCallsDesktopItem
    {
        /// <summary>
        /// Kept as the concrete CardView, whose View, Control and Model members the class drives
        /// directly.
        /// </summary>
        private readonly CardView cardView;
        /// <summary>
        /// Read once in Init; the range filter action mutates this instance, and SaveWidgetSettings
        /// hands the same instance back.
        /// </summary>
        MyCallsSettingsInfo widgetSettings;

        public MyCallsDesktopItem(ICardView cardView, ISkin skin) : base(skin)
        {
            this.cardView = (cardView as CardView);
        }

        /// <summary>
        /// Must be called before the control loads, because OnLoad builds the view from info and
        /// LoadData reads widgetSettings.
        /// </summary>
        public void Init(MyCallsViewInfo info)
        {
            this.info = info;
            this.widgetSettings = this.info.GetWidgetSettingsFunc();
            this.Load += OnLoad;
        }

        private void InitControl()
        {
            #region Init ListView
            // Passes CardViewInit as the callback that defines the columns and the action
            // dropdown.
            cardView.Init(skin, skin.FormSkin.BackColor, CardViewInit);

            var control = cardView.Control;
            control.Dock = DockStyle.Fill;
            control.Parent = this;

            WidgetsHelper.SetCardViewDefaultSettings(cardView);

            cardView.View.FieldValueClick += View_FieldValueClick;

            foreach (LayoutViewColumn item in cardView.View.Columns)
            {
                // Only columns with an editor assigned stay editable, which keeps the action
                // dropdown usable while plain fields are read-only; every field caption is hidden.
                item.OptionsColumn.AllowEdit = (item.ColumnEdit != null);
                item.LayoutViewField.TextVisible = false;
            }

            cardView.View.CardClick += async (s, e) =>
            {
                // A single click does nothing here; only a double-click (Clicks of 2 or more)
                // opens the focused call, while single clicks on Subject go through
                // View_FieldValueClick.
                if (e.Clicks < 2)
                    return;

                await OpenItemInfo();
            };

            #endregion
        }

        private async Task OpenItemInfo()
        {
            // Whatever row has focus is cast to MyCallsItemInfo; if none is focused or the cast
            // fails, null is passed on to OpenItemAction unchanged.
            var item = cardView.View.GetFocusedRow() as MyCallsItemInfo;

            await info.BusinessItem.ExecuteAsInteractiveAsync(async (i) =>
            {
                await info.OpenItemAction(i, item);
            });
        }

        private async void OnLoad(object sender, EventArgs e)
        {
            InitControl();
        }

        protected override async Task LoadData()
        {
            await info.BusinessItem.ExecuteAsInteractiveAsync(async (i) =>
            {
                // Uses the range currently held in widgetSettings, so a reload after the filter
                // action picks up the new choice.
                var items = await info.GetItemsFunc(i, widgetSettings.SelectedRangeValue);

                var model = items;
                // The model is set through SafeInvoke since the awaited fetch may finish away from
                // the control's thread.
                this.SafeInvoke(c => { cardView.Model = model; });
            });
        }

        private void CardViewInit()
        {
            // Column order matters: ServiceAction becomes Columns[0] and Subject Columns[1], and
            // both are looked up by index at the end of this method. ServiceAction is unbound and
            // yields an empty string, so the card shows only its button.
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = String.Empty },
                FieldName = "ServiceAction",
                FontStyleName = FontStyle.Bold.ToString(),
                CustomUnboundColumnDataFunc = (x) => string.Empty
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = String.Empty },
                FieldName = "Subject",
                FontStyleName = FontStyle.Bold.ToString()
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = String.Empty },
                FieldName = "CompanyName"
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = String.Empty },
                FieldName = "ContactFLName"
            });

            // The HH pattern gives 24-hour time, so 14:30 shows as 14:30.
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = info.StartCaption },
                FieldName = "Start",
                DisplayFormat = new DisplayFormatInfo() { FormatTypeName = FormatType.DateTime.ToString(), FormatString = "dd.MM.yyyy - HH:mm" }
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = info.PhoneNumberCaption },
                FieldName = "PhoneNumber"
            });

            cardView.View.OptionsView.FocusRectStyle = DevExpress.XtraGrid.Views.Layout.FocusRectStyle.None;

            // Image combo box listing the per-call actions; each entry's value is the action
            // delegate itself.
            var serviceActionsCol = new RepositoryItemImageComboBox();
            ImageCollection smallImagesCol = new ImageCollection();
            serviceActionsCol.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
            serviceActionsCol.LookAndFeel.UseDefaultLookAndFeel = false;
            serviceActionsCol.SmallImages = smallImagesCol;
            serviceActionsCol.TextEditStyle = TextEditStyles.HideTextEditor;
            serviceActionsCol.BorderStyle = BorderStyles.Default;
            serviceActionsCol.ButtonsStyle = BorderStyles.Default;
            serviceActionsCol.EditValueChanging += async (s, e) =>
            {
                // The chosen entry's value is the delegate from ItemActions, and it runs for the
                // focused card.
                var infoFunc = e.NewValue as Func<IInteractive, MyCallsItemInfo, Task>;

                var item = cardView.View.GetFocusedRow() as MyCallsItemInfo;

                // Clearing NewValue happens before the first await, while the event is still being
                // raised, so the cell does not keep the picked action and the same action can be
                // picked again.
                e.NewValue = null;

                await info.BusinessItem.ExecuteAsInteractiveAsync(async (i) =>
                {
                    await infoFunc(i, item);
                });
            };

            int index = 0;
            // Image indexes follow insertion order: with three actions, entries get indexes 0, 1
            // and 2, matching the images added in the same pass.
            foreach (var itemAction in info.ItemActions)
            {
                serviceActionsCol.Items.Add(itemAction.Key.Text, itemAction.Value, index);
                smallImagesCol.AddImage(itemAction.Key.Image);
                index++;
            }

            // Registers the editor with the grid control before it is assigned as the column
            // editor below.
            cardView.View.GridControl.RepositoryItems.Add(serviceActionsCol);

            // Restyles the combo's first button as a transparent glyph showing ContextButtonImage,
            // in both normal and pressed states.
            var serviceActionsButton = serviceActionsCol.Buttons[0];
            serviceActionsButton.Appearance.BackColor = System.Drawing.Color.Transparent;
            serviceActionsButton.Appearance.BackColor2 = System.Drawing.Color.Transparent;
            serviceActionsButton.Appearance.BorderColor = System.Drawing.Color.Transparent;
            serviceActionsButton.Appearance.Options.UseBackColor = true;
            serviceActionsButton.Appearance.Options.UseBorderColor = true;
            serviceActionsButton.AppearancePressed.BackColor = System.Drawing.Color.Transparent;
            serviceActionsButton.AppearancePressed.BackColor2 = System.Drawing.Color.Transparent;
            serviceActionsButton.AppearancePressed.BorderColor = System.Drawing.Color.Transparent;
            serviceActionsButton.AppearancePressed.Options.UseBackColor = true;
            serviceActionsButton.AppearancePressed.Options.UseBorderColor = true;
            serviceActionsButton.Kind = ButtonPredefines.Glyph;
            serviceActionsButton.ImageOptions.Image = info.ContextButtonImage;

            LayoutViewColumn serviceActionCol = cardView.View.Columns[0];
            serviceActionCol.ColumnEdit = serviceActionsCol;

            {
                // Custom constraints let the field shrink to a 20 by 20 minimum.
                serviceActionCol.LayoutViewField.SizeConstraintsType = SizeConstraintsType.Custom;
                serviceActionCol.LayoutViewField.MinSize = new System.Drawing.Size(20, 20);
            }

            // ShowAlways keeps the button visible on every card, not only the focused one.
            serviceActionCol.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowAlways;

            {
                serviceActionCol.AppearanceCell.BackColor = System.Drawing.Color.Transparent;
                serviceActionCol.AppearanceCell.BackColor2 = System.Drawing.Color.Transparent;
                serviceActionCol.AppearanceCell.BorderColor = System.Drawing.Color.Transparent;
            }

            serviceActionCol.LayoutViewField.TextVisible = false;

            var subjectCol = cardView.View.Columns[1];
            // Moves the action field relative to the Subject field (InsertType.Bottom, inside its
            // group), which is why Subject must sit at Columns[1].
            serviceActionCol.LayoutViewField.Move(subjectCol.LayoutViewField, InsertType.Bottom, MoveType.Inside);
        }

        private async void View_FieldValueClick(object sender, FieldValueClickEventArgs e)
        {
            // Only clicks on the Subject value open the call; other fields ignore single clicks.
            if (e.Column.FieldName != "Subject")
                return;

            await OpenItemInfo();
        }

        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            // The iterator runs lazily, so captions and the selected entry are built each time the
            // caller enumerates the actions.
            var selectionItems = info.FilterCaptions.Select(i => new DesktopItemActionSelectionItemInfo<DateRangeFilter>
            {
                Value = i.Key,
                Text = i.Value.Text,
                Image = i.Value.Image
            }).ToArray();

            yield return new DesktopItemActionSelectionInfo
            {
                Items = selectionItems,
                SelectedItem = selectionItems.First((i) => i.Value == widgetSettings.SelectedRangeValue),
                Action = async (s, item) =>
                {
                    // Updates the shared settings in place before reloading, so LoadData and a
                    // later SaveWidgetSettings both see the new range.
                    widgetSettings.SelectedRangeValue = (s as DesktopItemActionSelectionItemInfo<DateRangeFilter>).Value;

                    await LoadData();
                },
                Image = info.FilterIcon
            };

            // Second action: a button that runs CreateCallAction through the business item's
            // interactive wrapper.
            yield return new DesktopItemActionButtonInfo
            {
                Image = info.CreateCallCaption.Image,
                Text = info.CreateCallCaption.Text,
                Action = async (s, e) =>
                {
                    await info.BusinessItem.ExecuteAsInteractiveAsync(async (i) =>
                    {
                        await info.CreateCallAction(i);
                    });
                }
            };
        }

        public void SaveWidgetSettings()
        {
            info.SaveWidgetSettingsAction(widgetSettings);
        }
    }
}
