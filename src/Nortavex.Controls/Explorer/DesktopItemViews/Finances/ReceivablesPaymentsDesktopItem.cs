/*
 * Shows receivables and payables figures for one chosen company as a single stretched card, with a
 * glyph button after each value that opens receivables or payables. Init must run first: it stores
 * the view info, reads the saved settings once, and waits for the Load event before building the
 * card view. LoadData asks GetItemsFunc for the selected company's items and hands them to the
 * card view on the UI thread. The company filter action and SaveWidgetSettings share the same
 * settings object, so a new selection persists only when SaveWidgetSettings is called.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraGrid.Views.Layout.Events;
using DevExpress.XtraLayout.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;
using BW2Browser = OblaTec.BW2Browser;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Finances
{
    internal class ReceivablesPaymentsDesktopItem : DesktopBaseItem<ReceivablesPaymentsViewInfo>, IReceivablesPaymentsDesktopItem
    {
        #region ...Fields...


        private readonly CardView cardView;
        private ReceivablesPaymentsSettingsInfo widgetSettings;
        #endregion

        #region ...Initialization...

        public ReceivablesPaymentsDesktopItem(ICardView cardView, ISkin skin) : base(skin)
        {
            // The "as" cast leaves the field null if the ICardView given is not a CardView, and
            // every later use of cardView would then throw.
            this.cardView = cardView as CardView;
        }
        private async void View_FieldValueClick(object sender, FieldValueClickEventArgs e)
        {
           
            // Both this check and the next rely on the card view naming each column "col" plus its
            // FieldName, as set up in CardViewInit.
            if (e.Column.Name == "colOpenReceivablesBtn")
            {
                 await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i => {
                        await this.info.OpenReceivablesItemAction(i);
                    });
            }
            if (e.Column.Name == "colOpenPayableBtn")
            {
                 await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i => {
                        await this.info.OpenPayableItemAction(i);
                    });
            }
        }
        /// <summary>
        /// Must be called before the control loads, because OnLoad and LoadData read info and
        /// widgetSettings without null checks.
        /// </summary>
        public void Init(ReceivablesPaymentsViewInfo info)
        {
            this.info = info;
            // Settings are read only here; later changes live in memory until SaveWidgetSettings
            // passes them back.
            this.widgetSettings = this.info.GetWidgetSettingsFunc.Invoke();
            // The card view is built on Load rather than here, so the control can be created and
            // initialised before it is shown.
            Load += OnLoad;
        }

        private void InitControl()
        {
            // CardViewInit is handed over as the callback that adds the columns and button
            // editors.
            cardView.Init(skin, skin.FormSkin.BackColor, CardViewInit);
            Control cardControl = cardView.Control;
            cardControl.Dock = DockStyle.Fill;
            cardControl.Parent = this;
            cardView.View.FieldValueClick += new FieldValueClickEventHandler(View_FieldValueClick);
            // The single-card preset turns AllowEdit off for every column, which the loop below
            // partly undoes.
            WidgetsHelper.SetCardViewSingleCardModeSettings(cardView);
            foreach (LayoutViewColumn col in cardView.View.Columns)
            {
                // Only columns that have a repository editor, the two button columns, become
                // editable again; the label and value columns stay read-only.
                col.OptionsColumn.AllowEdit = col.ColumnEdit != null;
            }
        }

        private void OnLoad(object sender, EventArgs e)
        {
            InitControl();
        }
        #endregion

        #region ...Methods...
        /// <summary>
        /// Load Receivables and Payments Data
        /// </summary>
        /// <returns></returns>
        protected override async Task LoadData()
        {

         await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
         {
             // With no company selected nothing is fetched and the card keeps whatever model it
             // already had.
             if (this.widgetSettings.SelectedCompanyValue != null)
                 {

                     // The cast to int is safe here because the null case is excluded by the check
                     // above.
                     var model = await this.info.GetItemsFunc(i, (int)this.widgetSettings.SelectedCompanyValue);

                     this.SafeInvoke(c => {
                         //set view control data source to model
                         this.cardView.Model = model;
                     }, true);
                 }
            });
        }
        /// <summary>
        /// Card view initialization
        /// </summary>
        private void CardViewInit()
        {
            // These names serve both as FieldName and, with the "col" prefix, as the column names
            // used for lookup and in the click handler.
            string ReceivablesButtonCol = "OpenReceivablesBtn";
            string PayableButtonCol = "OpenPayableBtn";
            //Adding layoutView Column
            //Receivables label column
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "Receivables_Label",
                CustomUnboundColumnDataFunc = info.ReceivablesLabelColDataFunc
            });
                                    
            //Receivables value column
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "ReceivablesValue",
                CustomUnboundColumnDataFunc = info.ReceivablesValueColDataFunc,
                ColumnFont = info.ColCaptionFont
            });
            //ReceivablesButtonCol
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = ReceivablesButtonCol,
                CustomUnboundColumnDataFunc = i => string.Empty
            });
            //Payable label column
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "Payable_Label",
                CustomUnboundColumnDataFunc = info.PayableLabelColDataFunc
            });
            //Payable value column
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "PayableValue",
                CustomUnboundColumnDataFunc = info.PayableValueColDataFunc,
                ColumnFont = info.ColCaptionFont
            });
            //Button column Payable
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = PayableButtonCol,
                CustomUnboundColumnDataFunc = i => string.Empty
            });
            //Adding dummy column
            cardView.AddColumn(new AddColumnInfo { Caption = new ColumnCaptionInfo { Text = string.Empty }, FieldName = "FakeField",
                CustomUnboundColumnDataFunc = i => string.Empty
            });
            //repository item for Receivables column
            var receivablesRepoItem = new RepositoryItemImageComboBox();
            // The text editor is disabled and the borders are removed, so the cell shows only the
            // button glyph.
            InitRepoItem(receivablesRepoItem);
            //add repo item for the receivables button
            cardView.View.GridControl.RepositoryItems.Add(receivablesRepoItem);
            //Receivables buttons a appearance
            InitButtonProperties(receivablesRepoItem.Buttons[0]);
            //assigning repo item to column edit to receivables button col name
            var receivablesColumn = cardView.View.Columns.ColumnByName("col" + ReceivablesButtonCol);
            receivablesColumn.ColumnEdit = receivablesRepoItem;
            //updating settings of Receivables button cloumn  (set optionsColumn.allowedit=true)
            InitButtonColumnProperties(receivablesColumn);
            //Re-position down arrow button column
            var layoutViewColumn1 = cardView.View.Columns.ColumnByName("colReceivablesValue");
            // Places the receivables button field to the right of the receivables value field,
            // inside the same layout group, so the value and its button sit on one line.
            receivablesColumn.LayoutViewField.Move(layoutViewColumn1.LayoutViewField, InsertType.Right, MoveType.Inside);
            //repository item for payable column
            var payableRepoItem = new RepositoryItemImageComboBox();
            InitRepoItem(payableRepoItem);
            cardView.View.GridControl.RepositoryItems.Add(payableRepoItem);
            InitButtonProperties(payableRepoItem.Buttons[0]);
            var payableColumn = cardView.View.Columns.ColumnByName("col" + PayableButtonCol);
            payableColumn.ColumnEdit = payableRepoItem;
            InitButtonColumnProperties(payableColumn);
            var layoutViewColumn2 = cardView.View.Columns.ColumnByName("colPayableValue");
            payableColumn.LayoutViewField.Move(layoutViewColumn2.LayoutViewField, InsertType.Right, MoveType.Inside);
        }
        /// <summary>
        /// Shared by both button editors so they look the same.
        /// </summary>
        private void InitRepoItem(RepositoryItemImageComboBox item)
        {
            item.LookAndFeel.Style = DevExpress.LookAndFeel.LookAndFeelStyle.UltraFlat;
            item.LookAndFeel.UseDefaultLookAndFeel = false;
            item.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor;
            item.BorderStyle = BorderStyles.NoBorder;
            item.ButtonsStyle = BorderStyles.NoBorder;
        }
        /// <summary>
        /// Makes the button background and border transparent in both the normal and pressed
        /// states, so only the glyph image is visible.
        /// </summary>
        private void InitButtonProperties(EditorButton editorButton)
        {
            editorButton.Appearance.BackColor = System.Drawing.Color.Transparent;
            editorButton.Appearance.BackColor2 = System.Drawing.Color.Transparent;
            editorButton.Appearance.BorderColor = System.Drawing.Color.Transparent;
            editorButton.Appearance.Options.UseBackColor = true;
            editorButton.Appearance.Options.UseBorderColor = true;
            editorButton.AppearancePressed.BackColor = System.Drawing.Color.Transparent;
            editorButton.AppearancePressed.BackColor2 = System.Drawing.Color.Transparent;
            editorButton.AppearancePressed.BorderColor = System.Drawing.Color.Transparent;
            editorButton.AppearancePressed.Options.UseBackColor = true;
            editorButton.AppearancePressed.Options.UseBorderColor = true;
            editorButton.Kind = ButtonPredefines.Glyph;
            editorButton.ImageOptions.Image = info.OpenPayableIcon;
        }
        /// <summary>
        /// Limits a button field to 20 or 21 pixels wide with a minimum height of 20, always shows
        /// its button, makes the cell transparent and hides the field caption.
        /// </summary>
        private void InitButtonColumnProperties(LayoutViewColumn serviceColumn)
        {
            serviceColumn.LayoutViewField.SizeConstraintsType = DevExpress.XtraLayout.SizeConstraintsType.Custom;
            serviceColumn.LayoutViewField.MinSize = new System.Drawing.Size(20, 20);
            serviceColumn.LayoutViewField.MaxSize = new System.Drawing.Size(21, 0);
            serviceColumn.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowAlways;
            serviceColumn.AppearanceCell.BackColor = System.Drawing.Color.Transparent;
            serviceColumn.AppearanceCell.BackColor2 = System.Drawing.Color.Transparent;
            serviceColumn.AppearanceCell.BorderColor = System.Drawing.Color.Transparent;
            serviceColumn.LayoutViewField.TextVisible = false;

        }

        #endregion

        /// <summary>
        /// Get widget item filter actions
        /// </summary>
        /// <returns></returns>
        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            // Companies whose name is null or empty are dropped; the dictionary key becomes the
            // selection value. For example, {1: "North", 2: ""} yields one item with Value 1 and
            // Text "North".
            var items = info.CompanyFilter.Where(w => !string.IsNullOrEmpty(w.Value.Name)).Select(i => new DesktopItemActionSelectionItemInfo<int>
                {
                    Value = i.Key,
                    Text = i.Value.Name
                })
                .ToArray();

            // The method is an iterator, so this single filter action is built only when the
            // caller enumerates the result.
            yield return new DesktopItemActionSelectionInfo
            {
                Items = items,
                SelectedItem = widgetSettings.SelectedCompanyValue == null
                ? null
                : items.FirstOrDefault(i => i.Value == this.widgetSettings.SelectedCompanyValue.Value),
                Action = async (s, item) =>
                {
                    // The selected item is expected to be a
                    // DesktopItemActionSelectionItemInfo<int>; any other type makes the "as" cast
                    // return null and the Value access throw.
                    this.widgetSettings.SelectedCompanyValue = (s as DesktopItemActionSelectionItemInfo<int>).Value;
                    await LoadData();
                },
                Image = info.FilterIcon,
                Name = "CompanyFilterItem"
            };
        }
            /// <summary>
            /// Sends the same settings object that the company filter action changes, so the last
            /// selection is what gets saved.
            /// </summary>
            public void SaveWidgetSettings()
        {            
            this.info.SaveWidgetSettingsAction(this.widgetSettings);          
        }
    }
}
