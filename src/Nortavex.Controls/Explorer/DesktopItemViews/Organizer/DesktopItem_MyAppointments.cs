/*
 * Shows the user's appointments as cards in a desktop widget. Each card has an action dropdown,
 * and the widget header has a date-range filter and a create button. Init copies the absence type
 * id and the widget settings from the view info and defers building the control to the Load event.
 * InitControl passes CardViewInit to cardView.Init to define the columns and the action combo box.
 * LoadData fetches items for the current range through the business item's interactive execution
 * and assigns them as the card view's model. Choosing a filter changes widgetSettings and reloads;
 * SaveWidgetSettings hands that same object to the info's save action.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using System.Windows.Forms;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout.Events;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;
using FormatType = DevExpress.Utils.FormatType;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    /// <summary>
    ///     Визуальный элемент отображения встреч пользователя на рабочем столе
    /// </summary>
    internal class MyAppointmentsDesktopItem : DesktopBaseItem<MyAppointmentsViewInfo>, IMyAppointmentsDesktopItem
    {
        private readonly CardView cardView;
        /// <summary>
        /// Type id compared with each focused item's ItemId.Boid just before the action dropdown
        /// opens; matching items lose the remind action.
        /// </summary>
        private long AbsenceBOID;
        /// <summary>
        /// Read once in Init; the filter selection action changes it in place and
        /// SaveWidgetSettings passes it on for saving.
        /// </summary>
        private MyAppointmentsSettingsInfo widgetSettings;

        public MyAppointmentsDesktopItem(ICardView cardView, ISkin skin) : base(skin)
        {
            this.cardView = cardView as CardView;
        }

        /// <summary>
        /// Must be called before the control loads, because the Load handler and LoadData both read
        /// info and widgetSettings set here.
        /// </summary>
        public void Init(MyAppointmentsViewInfo info)
        {
            this.info = info;
            AbsenceBOID = this.info.AbsenceBOID;
            widgetSettings = this.info.GetWidgetSettingsFunc();
            Load += OnLoad;
        }

        private void InitControl()
        {
            cardView.Init(skin, skin.FormSkin.BackColor, CardViewInit);

            var control = cardView.Control;
            control.Dock = DockStyle.Fill;
            control.Parent = this;

            WidgetsHelper.SetCardViewDefaultSettings(cardView);

            // Only columns that received an editor, such as the action column given the combo box
            // in CardViewInit, stay editable so their dropdown can open; every field label is
            // hidden.
            foreach (LayoutViewColumn column in cardView.View.Columns)
            {
                column.OptionsColumn.AllowEdit = column.ColumnEdit != null;
                column.LayoutViewField.TextVisible = false;
            }

            cardView.View.CardClick += (s, e) =>
            {
                // Only a double click opens the item; a single click just focuses the card that
                // OpenItemInfo later reads.
                if (e.Clicks == 2)
                    OpenItemInfo();
            };
        }

        private async void OpenItemInfo()
        {
            var item = cardView.View.GetFocusedRow() as MyAppointmentsItemInfo;

            // The interactive execution supplies the IInteractive that OpenItemAction receives
            // together with the focused item.
            await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
            {
                await info.OpenItemAction(i, item);
            });
        }

        private void OnLoad(object sender, EventArgs e)
        {
            InitControl();
        }

        protected override async Task LoadData()
        {
            await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
            {
                // Reads SelectedRangeValue at call time, so a reload triggered by the filter
                // action uses the newly chosen range.
                var items = await info.GetItemsFunc(i, widgetSettings.SelectedRangeValue);

                this.SafeInvoke(c =>
                {
                    cardView.Model = items;
                });
            });
        }

        private void CardViewInit()
        {
            // Unbound first column that shows an empty string and only hosts the action combo box;
            // column order matters because indices 0 and 1 are used at the end of this method.
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo {Text = string.Empty},
                FieldName = nameof(MyAppointmentsItemInfo.ServiceAction),
                FontStyleName = FontStyle.Bold.ToString(),
                CustomUnboundColumnDataFunc = x => string.Empty
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo {Text = string.Empty},
                FieldName = nameof(MyAppointmentsItemInfo.Subject),
                FontStyleName = FontStyle.Bold.ToString()
            });

            // The format shows day.month.year, a dash and 24-hour time, so 2 pm appears as 14:00.
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo {Text = info.StartCaption},
                FieldName = nameof(MyAppointmentsItemInfo.StartDate),
                DisplayFormat = new DisplayFormatInfo
                {
                    FormatTypeName = FormatType.DateTime.ToString(),
                    FormatString = "dd.MM.yyyy - HH:mm"
                }
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo {Text = info.EndCaption},
                FieldName = nameof(MyAppointmentsItemInfo.EndDate),
                DisplayFormat = new DisplayFormatInfo
                {
                    FormatTypeName = FormatType.DateTime.ToString(),
                    FormatString = "dd.MM.yyyy - HH:mm"
                }
            });

            cardView.View.OptionsView.FocusRectStyle = DevExpress.XtraGrid.Views.Layout.FocusRectStyle.None;
            // Lists ItemActions; each entry's value is its action delegate and its image index
            // points into smallImageCollection.
            var actionComboBox = new RepositoryItemImageComboBox();
            var smallImageCollection = new ImageCollection();
            actionComboBox.LookAndFeel.Style = LookAndFeelStyle.UltraFlat;
            actionComboBox.LookAndFeel.UseDefaultLookAndFeel = false;
            actionComboBox.SmallImages = smallImageCollection;
            actionComboBox.TextEditStyle = TextEditStyles.DisableTextEditor;
            actionComboBox.BorderStyle = BorderStyles.Default;
            actionComboBox.ButtonsStyle = BorderStyles.Default;
            actionComboBox.BeforePopup += (s, e) =>
            {
                var editor = s as ImageComboBoxEdit;
                var item =
                    cardView.View.GetFocusedRow() as MyAppointmentsItemInfo;

                // Absence items get the entry whose Description equals RemindActionText removed
                // before the list shows, so reminding cannot be chosen for them.
                if (item.ItemId.Boid == AbsenceBOID)
                {
                    var remindItem =
                        editor.Properties.Items.Where(w => w.Description == info.RemindActionText)
                            .FirstOrDefault();

                    if (remindItem != null)
                        editor.Properties.Items.Remove(remindItem);
                }
            };

            // The selected value is the action delegate itself; NewValue is cleared so the cell
            // keeps no selection and the same action can be picked again.
            actionComboBox.EditValueChanging += async (s, e) =>
            {
                var action =
                    e.NewValue as Func<IInteractive, MyAppointmentsItemInfo,
                        Task>;
                var item =
                    cardView.View.GetFocusedRow() as MyAppointmentsItemInfo;
                e.NewValue = null;

                await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                {
                    await action(i, item);
                });
            };

            // Keeps each entry's image index equal to the image added in the same pass, e.g. the
            // third action uses index 2 and the third image.
            var actionCounter = 0;
            foreach (var action in info.ItemActions)
            {
                actionComboBox.Items.Add(action.Key.Text, action.Value, actionCounter);
                smallImageCollection.AddImage(action.Key.Image);
                actionCounter++;
            }

            // Registering the repository item with the grid lets the action column use it as its
            // editor below.
            cardView.View.GridControl.RepositoryItems.Add(actionComboBox);

            // The combo's first button is restyled as a transparent glyph showing
            // ContextButtonImage, both normally and when pressed.
            var contextButton = actionComboBox.Buttons[0];
            contextButton.Appearance.BackColor = Color.Transparent;
            contextButton.Appearance.BackColor2 = Color.Transparent;
            contextButton.Appearance.BorderColor = Color.Transparent;

            contextButton.Appearance.Options.UseBackColor = true;
            contextButton.Appearance.Options.UseBorderColor = true;

            contextButton.AppearancePressed.BackColor = Color.Transparent;
            contextButton.AppearancePressed.BackColor2 = Color.Transparent;
            contextButton.AppearancePressed.BorderColor = Color.Transparent;

            contextButton.AppearancePressed.Options.UseBackColor = true;
            contextButton.AppearancePressed.Options.UseBorderColor = true;

            contextButton.Kind = ButtonPredefines.Glyph;
            contextButton.ImageOptions.Image = info.ContextButtonImage;

            // The ServiceAction column added first; the 20x20 minimum and ShowAlways keep the
            // glyph button visible on every card.
            var actionColumn = cardView.View.Columns[0];
            actionColumn.ColumnEdit = actionComboBox;
            actionColumn.LayoutViewField.SizeConstraintsType = SizeConstraintsType.Custom;
            actionColumn.LayoutViewField.MinSize = new Size(20, 20);
            actionColumn.ShowButtonMode = ShowButtonModeEnum.ShowAlways;
            actionColumn.AppearanceCell.BackColor = Color.Transparent;
            actionColumn.AppearanceCell.BackColor2 = Color.Transparent;
            actionColumn.AppearanceCell.BorderColor = Color.Transparent;
            actionColumn.LayoutViewField.TextVisible = false;

            var subjectColumn = cardView.View.Columns[1];
            // Places the action field inside the subject field's area to its right, so the button
            // sits next to the subject.
            actionColumn.LayoutViewField.Move(subjectColumn.LayoutViewField, InsertType.Right, MoveType.Inside);
        }

        /// <summary>
        /// Yields the header actions lazily: a date-range selector followed by the create button.
        /// </summary>
        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            var items = info.FilterCaptions.Select(i => new DesktopItemActionSelectionItemInfo<DateRangeFilter>
            {
                Value = i.Key,
                Text = i.Value.Text,
                Image = i.Value.Image
            }).ToArray();

            yield return new DesktopItemActionSelectionInfo
            {
                Items = items,
                SelectedItem = items.First(i => i.Value == widgetSettings.SelectedRangeValue),
                Action = async (s, _) =>
                {
                    // Changes only the in-memory settings and reloads; the choice is saved only
                    // when SaveWidgetSettings runs.
                    widgetSettings.SelectedRangeValue = (s as DesktopItemActionSelectionItemInfo<DateRangeFilter>).Value;
                    await LoadData();
                },
                Image = info.FilterIcon
            };

            yield return new DesktopItemActionButtonInfo
            {
                Image = info.CreateCallCaption.Image,
                Text = info.CreateCallCaption.Text,
                Action = async (s, e) =>
                {
                    // Runs CreateCallAction in the interactive execution; the card list is not
                    // reloaded afterwards here.
                    await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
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

    /// <summary>
    /// Card row model; StartDate and EndDate are bound by name to the two date columns, while
    /// ServiceAction, Subject and ItemId come from the base class.
    /// </summary>
    public class MyAppointmentsItemInfo : MyDeskItemInfo
    {
        public DateTime StartDate { get; set; }

        public DateTime EndDate { get; set; }
    }
}
