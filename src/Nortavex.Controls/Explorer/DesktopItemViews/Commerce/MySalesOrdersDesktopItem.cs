/*
 * Shows a sales-order summary for one selected company as a single card of label and value fields.
 * It also offers a company picker and a create-quote button. Init stores the view info, reads the
 * saved settings once and defers building the card view to the Load event, where CardViewInit
 * defines six unbound columns. LoadData fetches the model for the chosen company inside the
 * business item's interactive wrapper. Picking a company changes the shared settings object and
 * reloads, and SaveWidgetSettings hands that same object back to the host.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Skin;
using DevExpress.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Nortavex.Controls.CompanySite;
using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Commerce
{
    internal class MySalesOrdersDesktopItem : DesktopBaseItem<MySalesOrdersViewInfo>, IMySalesOrdersDesktopItem, ISaveSettings
    {
        private readonly CardView cardView;

        /// <summary>
        /// Obtained once in Init and changed in place by the company picker; this same instance is
        /// what SaveWidgetSettings passes back.
        /// </summary>
        private MySalesOrdersSettingsInfo widgetSettings;

        public MySalesOrdersDesktopItem(ICardView cardView, ISkin skin) : base(skin)
        {
            this.cardView = cardView as CardView;
        }

        /// <summary>
        /// Must run before the control loads and before LoadData, since both rely on info and
        /// widgetSettings being set here.
        /// </summary>
        public void Init(MySalesOrdersViewInfo info)
        {
            this.info = info;
            widgetSettings = this.info.GetWidgetSettingsFunc();
            Load += OnLoad;
        }

        private void InitControl()
        {
            // CardViewInit is passed in as the callback that adds this widget's columns.
            cardView.Init(skin, skin.FormSkin.BackColor, CardViewInit);
            var control = cardView.Control;
            control.Dock = DockStyle.Fill;
            control.Parent = this;
            WidgetsHelper.SetCardViewSingleCardModeSettings(cardView);
        }

        private void OnLoad(object sender, EventArgs e)
        {
            InitControl();
        }

        /// <summary>
        /// When no company has been chosen, the whole body is skipped and the card keeps whatever
        /// model it had. Otherwise the items for that company id are fetched and assigned through
        /// SafeInvoke.
        /// </summary>
        protected override async Task LoadData()
        {
            await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
            {
                if (widgetSettings.SelectedCompanyId.HasValue)
                {
                    var model = await info.GetItemsFunc(i, widgetSettings.SelectedCompanyId.Value);

                    this.SafeInvoke(c => cardView.Model = model);
                }
            });
        }

        private void CardViewInit()
        {
            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "Order_Label",
                CustomUnboundColumnDataFunc = info.OrderLabelColDataFunc
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "OrderValue",
                ColumnFont = info.ColCaptionFont,
                CustomUnboundColumnDataFunc = info.OrderValueColDataFunc
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "Invoiced_Label",
                CustomUnboundColumnDataFunc = info.InvoicedLabelColDataFunc
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "InvoicedValue",
                CustomUnboundColumnDataFunc = info.InvoicedValueColDataFunc,
                ColumnFont = info.ColCaptionFont
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "Persent_Label",
                CustomUnboundColumnDataFunc = info.PercentLabelColDataFunc
            });

            cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "PersentagesValue",
                CustomUnboundColumnDataFunc = info.PercentValueColDataFunc,
                ColumnFont = info.ColCaptionFont
            });

            // Columns are taken by position: indexes 1 and 3 are the second and fourth AddColumn
            // calls above, OrderValue and InvoicedValue. Reordering those calls changes which
            // fields get the padding.
            var layoutViewFieldGoal = cardView.View.Columns[1];
            var layoutViewFieldAchieved = cardView.View.Columns[3];

            // Each side of the WinForms Padding from info is copied into the layout-field padding
            // type, so both value fields get identical padding.
            layoutViewFieldGoal.LayoutViewField.Padding = new DevExpress.XtraLayout.Utils.Padding(info.ValueColumnsPaddings.Left, info.ValueColumnsPaddings.Right,
                                                                                             info.ValueColumnsPaddings.Top, info.ValueColumnsPaddings.Bottom);
            layoutViewFieldAchieved.LayoutViewField.Padding = new DevExpress.XtraLayout.Utils.Padding(info.ValueColumnsPaddings.Left, info.ValueColumnsPaddings.Right,
                                                                                              info.ValueColumnsPaddings.Top, info.ValueColumnsPaddings.Bottom);

        }

        /// <summary>
        /// Runs lazily as an iterator, so CompanyFilter and the current selection are read when the
        /// caller enumerates, not when this is called.
        /// </summary>
        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            // Companies whose Name is null or empty are left out; for example {5: named, 7: empty}
            // yields a single item with value 5.
            var items = info.CompanyFilter
                .Where(w => !string.IsNullOrEmpty(w.Value.Name))
                .Select(i => new DesktopItemActionSelectionItemInfo<int>
                {
                    Value = i.Key,
                    Text = i.Value.Name,
                }).ToArray();

            yield return new DesktopItemActionSelectionInfo
            {
                Items = items,
                SelectedItem = !widgetSettings.SelectedCompanyId.HasValue ? null :
                items.FirstOrDefault(i => i.Value == widgetSettings.SelectedCompanyId.Value),
                Action = async (s, item) =>
                {
                    // The first action argument is read as the chosen item; its company id
                    // replaces the stored one before the card reloads with it.
                    widgetSettings.SelectedCompanyId = (s as DesktopItemActionSelectionItemInfo<int>).Value;
                    await LoadData();
                },
                Image = info.FilterIcon,
                Name = "CompanyFilterItem",
            };

            yield return new DesktopItemActionButtonInfo
            {
                Image = info.CreateQuoteCaption.Image,
                Text = info.CreateQuoteCaption.Text,
                Action = async (s, e) =>
                {
                    await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                        await info.CreateQuoteAction(i));
                }
            };
        }

        public void SaveWidgetSettings()
        {
            info.SaveWidgetSettingsAction(widgetSettings);
        }
    }
}
