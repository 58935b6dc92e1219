/*
 * Shows open sales quote totals for a chosen company and date range in a single card. Init stores
 * the view info, reads the saved filter settings through a delegate and defers building the card
 * view to the Load event. LoadData and the period action fetch items inside the business item's
 * interactive execution and hand them to the card model through SafeInvoke. GetDesktopItemActions
 * yields a company selector, a period selector and a create-quote button, and choosing a company
 * reloads the data and enables the period selector. The widgetSettings field is shared by the
 * loaders and the actions, and SaveWidgetSettings writes it back.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    using DevExpress.XtraBars;
    using DevExpress.XtraLayout;
    using DevExpress.XtraLayout.Utils;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading.Tasks;
    using System.Windows.Forms;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Skin;
    using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
    using Nortavex.Controls.Explorer.DesktopItemViews.Helper;
    using Nortavex.Controls.ListOfItems;
    using Nortavex.Controls.ListOfItems.Card;

    /// <summary>
    /// Dashboard widget showing open sales quote totals for one chosen company and date range in
    /// single card mode.
    /// </summary>
    internal class MyOpenSalesQuotesDesktopItem : DesktopBaseItem<MyOpenSalesQuotesViewInfo>, IMyOpenSalesQuotesDesktopItem
    {
        /// <summary>
        /// Holds the selected company id and date range. The selectors change it, LoadData and the
        /// period action read it, and SaveWidgetSettings persists it.
        /// </summary>
        private MyOpenSalesQuotesSettingsInfo widgetSettings;
        private readonly CardView cardView;

        public MyOpenSalesQuotesDesktopItem(ICardView cardView, ISkin skin)
            : base(skin)
        {
            // The as cast gives null for any ICardView that is not a CardView. CardViewInit relies
            // on CardView's View property.
            this.cardView = cardView as CardView;
        }

        /// <summary>
        /// Must run before the control loads and before GetDesktopItemActions is enumerated, since
        /// both use info and widgetSettings.
        /// </summary>
        public void Init(MyOpenSalesQuotesViewInfo info)
        {
            this.info = info;
            this.widgetSettings = this.info.GetWidgetSettingsFunc.Invoke();
            // The card view is built on Load rather than here, so that it is parented to a control
            // that is already being shown.
            this.Load += this.OnLoad;
        }

        private void InitControl()
        {
            // CardViewInit is handed to the card view as its column setup callback.
            this.cardView.Init(this.skin, this.skin.FormSkin.BackColor, this.CardViewInit);
            var cardControl = this.cardView.Control;
            cardControl.Dock = DockStyle.Fill;
            cardControl.Parent = this;
            // Applied after the control is parented and initialized by Init.
            WidgetsHelper.SetCardViewSingleCardModeSettings(this.cardView);
        }

        private void OnLoad(object sender, EventArgs e)
        {
            this.InitControl();
        }

        protected override async Task LoadData()
        {
            // The company check runs inside the interactive execution, so with no company chosen
            // the call still runs but fetches nothing.
            await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
            {
                // Nothing is fetched until a company has been chosen, so the card stays empty at
                // first.
                if (this.widgetSettings.SelectedCompanyId.HasValue)
                {
                    var items = await this.info.GetItemsFunc.Invoke(
                        i, this.widgetSettings.SelectedCompanyId.Value, this.widgetSettings.SelectedDateRangeFilter);
                    // The fetched items replace the card model as a whole rather than being merged
                    // into it.
                    this.SafeInvoke(c =>
                    {
                        this.cardView.Model = items;
                    });
                }
            });
        }

        private void CardViewInit()
        {
            // A label column filled entirely by SummLabelColDataFunc. The field name matches no
            // property.
            this.cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = "SummVolume_Label",
                CustomUnboundColumnDataFunc = this.info.SummLabelColDataFunc,
            });
            
            this.cardView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = string.Empty },
                FieldName = nameof(MyOpenSalesQuotesItemInfo.SummValue),
                ColumnFont = this.info.ColCaptionFont,
                CustomUnboundColumnDataFunc = this.info.SummValueColDataFunc,
            });

            // Index 1 is the value column because it is added second. Reordering the AddColumn
            // calls would move this padding to the label column.
            this.cardView.View.Columns[1].LayoutViewField.Padding = new DevExpress.XtraLayout.Utils.Padding(
                this.info.ValueColumnsPaddings.Left,
                this.info.ValueColumnsPaddings.Right,
                this.info.ValueColumnsPaddings.Top,
                this.info.ValueColumnsPaddings.Bottom);
        }

        /// <summary>
        /// This is an iterator, so the selection arrays are built only as the caller enumerates the
        /// actions, and the current widgetSettings are read at that time.
        /// </summary>
        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            // Companies with an empty name are left out of the selector.
            var selectionItems = this.info.CompanyFilter.Where(w => !string.IsNullOrEmpty(w.Value.Name)).Select(i => new DesktopItemActionSelectionItemInfo<int>
            {
                Value = i.Key,
                Text = i.Value.Name,
            }).ToArray();

            // SelectedItem stays null when no company is saved, or when the saved id is no longer
            // among the named companies.
            yield return new DesktopItemActionSelectionInfo
            {
                Items = selectionItems,
                SelectedItem = this.widgetSettings.SelectedCompanyId != null
                    ? selectionItems.FirstOrDefault(
                        i => i.Value == this.widgetSettings.SelectedCompanyId.Value)
                    : null,
                Action = async (s, item) =>
                {
                    // Storing the id before LoadData makes the reload use the new company.
                    this.widgetSettings.SelectedCompanyId = (s as DesktopItemActionSelectionItemInfo<int>).Value;
                    await this.LoadData();
                    // The period filter is looked up by the name PeriodFilterItem given below. It
                    // is enabled only once a company exists, because the period action
                    // dereferences SelectedCompanyId.Value.
                    item.Manager.Items["PeriodFilterItem"].Enabled = true;
                },
                Image = info.FilterIcon,
            };

            // Unlike the company list, every period entry is kept, including ones with empty text.
            var periodItems = this.info.PeriodFilter.Select(i => new DesktopItemActionSelectionItemInfo<OpenSalesQuotesDateRangeFilter>
            {
                Value = i.Key,
                Text = i.Value.Text,
            }).ToArray();
            
            yield return new DesktopItemActionSelectionInfo
            {
                Items = periodItems,
                SelectedItem = periodItems.First(
                    i => i.Value == this.widgetSettings.SelectedDateRangeFilter),
                Action = async (s, item) =>
                {
                    await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                    {
                        // The new range is stored before fetching, so the fetch and any later save
                        // both use it.
                        this.widgetSettings.SelectedDateRangeFilter = (s as DesktopItemActionSelectionItemInfo<OpenSalesQuotesDateRangeFilter>)
                                .Value;
                        var items = await this.info.GetItemsFunc.Invoke(
                                i, this.widgetSettings.SelectedCompanyId.Value, this.widgetSettings.SelectedDateRangeFilter);
                        this.SafeInvoke(c =>
                        {
                            this.cardView.Model = items;
                        });
                    });
                },
                Enabled = this.widgetSettings.SelectedCompanyId != null ? true : false,
                Image = info.FilterIcon,
                Name = "PeriodFilterItem",
            };

            // Creating a quote does not reload the card, so the totals shown stay as they are
            // until the next load or filter change.
            yield return new DesktopItemActionButtonInfo
            {
                Image = this.info.CreateQuoteCaption.Image,
                Text = this.info.CreateQuoteCaption.Text,
                Action = async (s, e) =>
                {
                    await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                    {
                        await this.info.CreateQuoteAction.Invoke(i);
                    });
                },
            };
        }

        /// <summary>
        /// Only the filter choices are persisted. The card layout is not saved.
        /// </summary>
        public void SaveWidgetSettings()
        {
            // Hands the live settings object to the save delegate.
            this.info.SaveWidgetSettingsAction.Invoke(this.widgetSettings);
        }
    }
}
