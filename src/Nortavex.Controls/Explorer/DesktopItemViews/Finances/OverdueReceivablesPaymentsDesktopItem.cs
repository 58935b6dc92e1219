/*
 * Builds a widget that shows receivables and payables figures as a card, with a clickable button
 * beside each value. Init stores the view info, reads the saved settings and subscribes to Load.
 * On Load the card view is created, and its unbound columns are added through the CardViewInit
 * callback. LoadData fetches the rows for the selected company through info.GetItemsFunc and
 * assigns them as the card model. The company selector from GetDesktopItemActions changes that
 * selection and reloads, a click on a button cell runs the matching open action from info, and
 * SaveWidgetSettings hands the settings back to info.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.LookAndFeel;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout.Events;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Finances
{
    /// <summary>
    /// Depends on info, which this class assigns but does not declare, being set by Init before the
    /// control loads, since the handlers, the column functions and LoadData all read it.
    /// </summary>
    class OverdueReceivablesPaymentsDesktopItem : DesktopBaseItem<OverdueReceivablesPaymentsViewInfo>, IOverdueReceivablesPaymentsDesktopItem
    {
        /// <summary>
        /// Concrete card view taken from the injected ICardView; its View, Control and AddColumn
        /// members are used directly throughout the class.
        /// </summary>
        readonly CardView cardView;
        /// <summary>
        /// Settings object returned by info.GetWidgetSettingsFunc; the company selector changes it
        /// in place and SaveWidgetSettings passes this same instance back.
        /// </summary>
        OverdueReceivablesPaymentsSettingsInfo widgetSettings;

        public OverdueReceivablesPaymentsDesktopItem(ICardView cardView, ISkin skin) : base(skin)
        {
            this.cardView = cardView as CardView;
        }

        /// <summary>
        /// Columns are named "col" plus their field name, so these two names match the button
        /// columns added in CardViewInit, and a click in any other field does nothing. Each action
        /// runs inside ExecuteAsInteractiveAsync, which supplies the IInteractive the action needs.
        /// </summary>
        private async void View_FieldValueClick(object sender, FieldValueClickEventArgs e)
        {
            if (e.Column.Name == "colOpenReceivablesBtn")
            {
                await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                {
                    await info.OpenReceivablesItemAction.Invoke(i);
                });
            }

            if (e.Column.Name == "colOpenPayableBtn")
            {
                await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                {
                    await info.OpenPayableItemAction.Invoke(i);
                });
            }
        }

        /// <summary>
        /// Must run before the control loads: it sets info and widgetSettings, which OnLoad,
        /// LoadData and the column functions read, and it defers building the grid until the Load
        /// event.
        /// </summary>
        public void Init(OverdueReceivablesPaymentsViewInfo info)
        {
            this.info = info;
            widgetSettings = this.info.GetWidgetSettingsFunc();
            Load += OnLoad;                        
        }

        /// <summary>
        /// Builds the grid inside this control and passes CardViewInit to cardView.Init so the
        /// columns are added as part of the card view's setup.
        /// </summary>
        private void InitControl()
        {
            cardView.Init(skin, skin.FormSkin.BackColor, CardViewInit);
            var control = cardView.Control;
            control.Dock = DockStyle.Fill;
            control.Parent = this;
            cardView.View.FieldValueClick += View_FieldValueClick;
            WidgetsHelper.SetCardViewSingleCardModeSettings(cardView);
            // Only columns that have an editor stay editable, which after CardViewInit are the two
            // button columns; this lets their buttons take clicks while the label and value fields
            // stay read-only.
            foreach (LayoutViewColumn col in cardView.View.Columns)
            {
                col.OptionsColumn.AllowEdit = col.ColumnEdit != null;
            }
        }

        private void OnLoad(object sender, EventArgs e)
        {
            InitControl();
        }

        /// <summary>
        /// Does nothing when no company is selected, so the card keeps whatever model it already
        /// had. Otherwise the rows for that company id are fetched, and the model is assigned
        /// inside SafeInvoke on this control.
        /// </summary>
        protected override async Task LoadData()
        {
            await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
            {
                if (widgetSettings.SelectedCompanyValue.HasValue)
                {
                    var model = await info.GetItemsFunc(i, widgetSettings.SelectedCompanyValue.Value);
                    this.SafeInvoke(c =>
                    {
                        cardView.Model = model;
                    });
                }

            });
        }

        /// <summary>
        /// Adds seven unbound columns with empty captions, in this order: receivables label, value
        /// and button, then payable label, value and button, and a placeholder field. The button
        /// columns return an empty string as data, so only their editor button shows. Each button
        /// column then gets its own image combo box editor and is moved to the right of its value
        /// field in the card layout.
        /// </summary>
        private void CardViewInit()
        {
            var openReceivablesFieldName = "OpenReceivablesBtn";
            var openPayableFieldName = "OpenPayableBtn";
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "Receivables_Label",
                CustomUnboundColumnDataFunc = info.ReceivablesLabelColDataFunc
            });
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "ReceivablesValue",
                CustomUnboundColumnDataFunc = info.ReceivablesValueColDataFunc,
                ColumnFont = info.ColCaptionFont,                
            });
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = openReceivablesFieldName,
                CustomUnboundColumnDataFunc = x => string.Empty
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "Payable_Label",
                CustomUnboundColumnDataFunc = info.PayableLabelColDataFunc
            });
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "PayableValue",
                CustomUnboundColumnDataFunc = info.PayableValueColDataFunc,
                ColumnFont = info.ColCaptionFont
            });
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = openPayableFieldName,
                CustomUnboundColumnDataFunc = x => string.Empty
            });
            //add custom column
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "FakeField",
                CustomUnboundColumnDataFunc = x => string.Empty
            });
            //set custom column repository
            var riOpenRecievables = new RepositoryItemImageComboBox();
            InitRepoItem(riOpenRecievables);
            cardView.View.GridControl.RepositoryItems.Add(riOpenRecievables);
            //set button properties
            InitButtonProperties(riOpenRecievables.Buttons[0]);
            // ColumnByName relies on the "col" plus field name naming, which View_FieldValueClick
            // also matches.
            var receivablesColumn = this.cardView.View.Columns.ColumnByName("col" + openReceivablesFieldName);
            receivablesColumn.ColumnEdit = riOpenRecievables;
            //set button column properties
            InitButtonColumnProperties(receivablesColumn);

            //move button column next to the receivables value
            var receivablesValueColumn = this.cardView.View.Columns.ColumnByName("colReceivablesValue");
            receivablesColumn.LayoutViewField.Move(receivablesValueColumn.LayoutViewField, InsertType.Right);

            var riOpenPayables = new RepositoryItemImageComboBox();
            InitRepoItem(riOpenPayables);
            cardView.View.GridControl.RepositoryItems.Add(riOpenPayables);
            //set button properties
            InitButtonProperties(riOpenPayables.Buttons[0]);
            var payableColumn = this.cardView.View.Columns.ColumnByName("col" + openPayableFieldName);
            payableColumn.ColumnEdit = riOpenPayables;
            //set button column properties
            InitButtonColumnProperties(payableColumn);

            //move button column next to the payable value
            var payableValueColumn = this.cardView.View.Columns.ColumnByName("colPayableValue");
            payableColumn.LayoutViewField.Move(payableValueColumn.LayoutViewField, InsertType.Right);
        }

        /// <summary>
        /// Turns the combo box into a bare button holder: flat style, no typing, and no border
        /// around the box or its buttons.
        /// </summary>
        private void InitRepoItem(RepositoryItemImageComboBox item)
        {
            item.LookAndFeel.Style = LookAndFeelStyle.UltraFlat;
            item.LookAndFeel.UseDefaultLookAndFeel = false;
            item.TextEditStyle = TextEditStyles.DisableTextEditor;
            item.BorderStyle = BorderStyles.NoBorder;
            item.ButtonsStyle = BorderStyles.NoBorder;
        }

        /// <summary>
        /// Makes the button draw only its glyph by setting a transparent fill and border for both
        /// the normal and pressed appearances; the Use flags make these colors take effect. The
        /// glyph image comes from info.
        /// </summary>
        private void InitButtonProperties(EditorButton editorButton)
        {
            editorButton.Appearance.BackColor = Color.Transparent;
            editorButton.Appearance.BackColor2 = Color.Transparent;
            editorButton.Appearance.BorderColor = Color.Transparent;
            editorButton.Appearance.Options.UseBackColor = true;
            editorButton.Appearance.Options.UseBorderColor = true;

            editorButton.AppearancePressed.BackColor = Color.Transparent;
            editorButton.AppearancePressed.BackColor2 = Color.Transparent;
            editorButton.AppearancePressed.BorderColor = Color.Transparent;
            editorButton.AppearancePressed.Options.UseBackColor = true;
            editorButton.AppearancePressed.Options.UseBorderColor = true;
            editorButton.Kind = ButtonPredefines.Glyph;
            editorButton.ImageOptions.Image = info.OpenPayableIcon;
        }

        /// <summary>
        /// Keeps the button field between 20 and 21 pixels wide, shows the button even when the
        /// cell has no focus, and hides the field caption and the cell background.
        /// </summary>
        private void InitButtonColumnProperties(LayoutViewColumn serviceColumn)
        {
            serviceColumn.LayoutViewField.SizeConstraintsType = SizeConstraintsType.Custom;
            serviceColumn.LayoutViewField.MinSize = new Size(20, 20);
            serviceColumn.LayoutViewField.MaxSize = new Size(21, 0);
            serviceColumn.ShowButtonMode = ShowButtonModeEnum.ShowAlways;
            serviceColumn.AppearanceCell.BackColor = Color.Transparent;
            serviceColumn.AppearanceCell.BackColor2 = Color.Transparent;
            serviceColumn.AppearanceCell.BorderColor = Color.Transparent;
            serviceColumn.LayoutViewField.TextVisible = false;
        }

        /// <summary>
        /// Yields one selection action for the company filter, and as an iterator it reads
        /// info.CompanyFilter only when the result is enumerated. Companies with a null or empty
        /// name are left out. SelectedItem is null when no company is saved or the saved id is not
        /// among the listed items. Choosing an item stores its id in widgetSettings and reloads,
        /// but the choice is kept only once SaveWidgetSettings is called.
        /// </summary>
        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            var items =
                info.CompanyFilter.Where(w => !string.IsNullOrEmpty(w.Value.Name)).Select(i => new DesktopItemActionSelectionItemInfo<int>
                {
                    Value = i.Key,
                    Text = i.Value.Name
                }).ToArray();
            yield return new DesktopItemActionSelectionInfo
            {
                Items = items,
                SelectedItem = !widgetSettings.SelectedCompanyValue.HasValue ? null : items.FirstOrDefault(i => i.Value == widgetSettings.SelectedCompanyValue.Value),
                Action = async (s, item) =>
                {
                    widgetSettings.SelectedCompanyValue = (s as DesktopItemActionSelectionItemInfo<int>).Value;
                    await LoadData();
                },
                Image = info.FilterIcon,
                Name = "CompanyFilterItem"
            };
        }

        public void SaveWidgetSettings()
        {
            info.SaveWidgetSettingsAction(widgetSettings);
        }
    }

    /// <summary>
    /// One row of the card; its figures reach the card through the unbound column functions in the
    /// view info, not through bound fields.
    /// </summary>
    public class OverdueReceivablesPaymentsItemInfo : DesktopBaseItemInfo
    {
        public decimal OverdueReceivablesValue { get; set; }
        public decimal OverduePayablesValue { get; set; }
        public string CompanyCurrency { get; set; }
    }

    /// <summary>
    /// Everything the widget takes from its host: data loading, open actions, column data
    /// functions, font, icons, and the delegates that load and save settings.
    /// </summary>
    public class OverdueReceivablesPaymentsViewInfo : DesktopItemViewInfo
    {
        public OverdueReceivablesPaymentsViewInfo()
        {

        }

        public OverdueReceivablesPaymentsViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem) : base(desktopItem, navigationItem)
        {

        }

        /// <summary>
        /// Keys are the company ids offered in the filter and passed to GetItemsFunc; an entry is
        /// listed only when its Name is not null or empty.
        /// </summary>
        public IDictionary<int, Nortavex.Controls.CompanySite.EntityInfo> CompanyFilter { get; set; }
        /// <summary>
        /// Takes the interactive context and the selected company id, and returns the rows that are
        /// set as the card model.
        /// </summary>
        public Func<IInteractive, int, Task<ICollection<OverdueReceivablesPaymentsItemInfo>>> GetItemsFunc { get; set; }
        public IDictionary<CaptionInfo, Func<IInteractive, OverdueReceivablesPaymentsItemInfo, Task>> ItemActions { get; set; }
        public Func<IInteractive, Task> OpenReceivablesItemAction { get; set; }
        public Func<IInteractive, Task> OpenPayableItemAction { get; set; }
        public Func<IInteractive, Task> CustomColumnDisplayText { get; set; }
        public Image FilterIcon { get; set; }
        /// <summary>
        /// Supply the data for the unbound label and value columns added in CardViewInit.
        /// </summary>
        public Func<object, object> ReceivablesLabelColDataFunc { get; set; }
        public Func<object, object> PayableLabelColDataFunc { get; set; }
        public Func<object, object> ReceivablesValueColDataFunc { get; set; }
        public Func<object, object> PayableValueColDataFunc { get; set; }
        /// <summary>
        /// Applied as the font of both value columns.
        /// </summary>
        public Font ColCaptionFont { get; set; }
        public System.Windows.Forms.Padding ValueColumnsPaddings { get; set; }
        public Image OpenPayableIcon { get; set; }
        public Image OpenReceivablesIcon { get; set; }
        /// <summary>
        /// Receives the same settings instance that GetWidgetSettingsFunc supplied in Init, with
        /// any company change already applied.
        /// </summary>
        public Action<OverdueReceivablesPaymentsSettingsInfo> SaveWidgetSettingsAction { get; set; }
        public Func<OverdueReceivablesPaymentsSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }
}
