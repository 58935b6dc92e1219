/*
 * Shows the user's opportunities in a grid and lets the user filter them by period and by status.
 * Init stores the view info and reads the saved widget settings once, then builds the grid when
 * the control loads. Data is fetched through the info's GetItemsFunc with the current filters. The
 * filter pickers and a create button come from GetDesktopItemActions. Filter choices and the grid
 * layout all live in one settings object, which SaveWidgetSettings writes back.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    using DevExpress.XtraBars;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.IO;
    using System.Linq;
    using System.Text;
    using System.Threading.Tasks;
    using System.Windows.Forms;
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.Skin;
    using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
    using Nortavex.Controls.ListOfItems;
    using Nortavex.Controls.ListOfItems.Grid;

    internal class MyOpportunitiesDesktopItem : DesktopBaseItem<MyOpportunitiesViewInfo>, IMyOpportunitiesDesktopItem
    {
        /// <summary>
        /// Injected grid wrapper; its control is docked into this widget in InitControl.
        /// </summary>
        private readonly IGridView gridView;
        
        /// <summary>
        /// Shared mutable state: both filter actions and LoadData read and change it, and
        /// SaveWidgetSettings hands this same instance to the save delegate.
        /// </summary>
        private MyOpportunitiesSettingsInfo widgetSettings;

        public MyOpportunitiesDesktopItem(IGridView gridView, ISkin skin)
            : base(skin)
        {
            this.gridView = gridView;
        }

        /// <summary>
        /// Init must run before the control loads and before LoadData or GetDesktopItemActions,
        /// because all of them dereference info and widgetSettings.
        /// </summary>
        public void Init(MyOpportunitiesViewInfo info)
        {
            this.info = info;
            this.widgetSettings = this.info.GetWidgetSettingsFunc.Invoke();
            // Grid construction is deferred to Load, so columns are added only once the control
            // exists.
            this.Load += this.OnLoad;
        }

        private void InitControl()
        {
            // GridViewInit is passed as a callback, so the columns and the layout restore are set
            // up by the grid's own initialisation.
            this.gridView.Init(this.skin, this.skin.FormSkin.BackColor, this.GridViewInit);
            var gridControl = this.gridView.Control;
            gridControl.Dock = DockStyle.Fill;
            gridControl.Parent = this;
        }

        private void OnLoad(object sender, EventArgs e)
        {
            this.InitControl();
        }

        protected override async Task LoadData()
        {
            // A status id of 0 means no status has been chosen yet, so the first caption key is
            // used. For example, with captions keyed 5 and 7 and a stored 0, the query runs with
            // status 5.
            await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
            {
                if (this.widgetSettings.StatusFilterKindId == 0 && this.info.FilterStatusCaptions.Any())
                {
                    this.widgetSettings.StatusFilterKindId = this.info.FilterStatusCaptions.FirstOrDefault().Key;
                }
                
                var items = await this.info.GetItemsFunc.Invoke(i, this.widgetSettings.PeriodFilterKind, this.widgetSettings.StatusFilterKindId);
                // The model is assigned through SafeInvoke, not directly in the awaited
                // continuation.
                this.SafeInvoke(c =>
                {
                    this.gridView.Model = items;
                });
            });
        }

        private void GridViewInit()
        {
            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.info.ColumnsCaptions.StartDate },
                FieldName = nameof(MyOpportunitiesItemInfo.StartDate),
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.info.ColumnsCaptions.EndDate },
                FieldName = nameof(MyOpportunitiesItemInfo.EndDate),
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.info.ColumnsCaptions.OpportunityName },
                FieldName = nameof(MyOpportunitiesItemInfo.OpportunityName),
                ColumnFont = this.info.ColLinkFont,
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.info.ColumnsCaptions.Probability },
                FieldName = nameof(MyOpportunitiesItemInfo.Probability),
                CustomUnboundColumnDataFunc = this.info.PercentValueColDataFunc,
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.info.ColumnsCaptions.CustomerName },
                FieldName = nameof(MyOpportunitiesItemInfo.CustomerName),
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.info.ColumnsCaptions.OpportunityVolume },
                FieldName = nameof(MyOpportunitiesItemInfo.OpportunityVolume),
                CustomUnboundColumnDataFunc = this.info.OpportunityAmoutValueColDataFunc,
            });

            this.gridView.AddColumn(new AddColumnInfo
            {
                Caption = new ColumnCaptionInfo { Text = this.info.ColumnsCaptions.Status },
                FieldName = nameof(MyOpportunitiesItemInfo.Status),
            });

            // The layout is restored only after every column has been added, so the saved layout
            // can match those columns by field name. If nothing was saved, the default column
            // order is kept.
            if (!string.IsNullOrEmpty(this.widgetSettings.GridLayout))
            {
                using (var stream = new System.IO.MemoryStream(Encoding.UTF8.GetBytes(this.widgetSettings.GridLayout)))
                {
                    this.gridView.TryRestoreLayoutFromStream(stream);
                }
            }

            this.gridView.DisableGrouping();
            
            // Only left clicks on the opportunity name column open an item. The row argument is
            // ignored, and the item comes from the grid selection instead.
            this.gridView.AddRowCellClickAction(nameof(MyOpportunitiesItemInfo.OpportunityName), async (button, clicks, row) =>
            {
                if (button != MouseButtons.Left)
                {
                    return;
                }

                // The as cast and FirstOrDefault give null when nothing is selected, and that null
                // is passed to OpenItemAction unchanged.
                var selectedItem = this.gridView.GetSelected().ToList().FirstOrDefault() as MyOpportunitiesItemInfo;

                await info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                {
                    await this.info.OpenItemAction.Invoke(i, selectedItem);
                });
            });
        }

        /// <summary>
        /// This is an iterator, so none of its code runs until the caller enumerates it. That
        /// includes the status default below.
        /// </summary>
        public IEnumerable<DesktopItemActionInfo> GetDesktopItemActions()
        {
            var selectionItems = this.info.FilterPeriodCaptions.Select(i => new DesktopItemActionSelectionItemInfo<MyOpportunityPeriodFilter>
            {
                Value = i.Key,
                Text = i.Value.Text,
                Image = i.Value.Image,
            }).ToArray();

            yield return new DesktopItemActionSelectionInfo
            {
                Items = selectionItems,
                SelectedItem = selectionItems.First(i => i.Value == this.widgetSettings.PeriodFilterKind),
                Action = async (s, item) =>
                {
                    // After changing the period, the method reloads through LoadData, which uses
                    // the status already stored.
                    this.widgetSettings.PeriodFilterKind = (s as DesktopItemActionSelectionItemInfo<MyOpportunityPeriodFilter>).Value;
                    await this.LoadData();
                },
                Image = info.FilterIcon,
            };
            
            var statusItems = this.info.FilterStatusCaptions.Select(i => new DesktopItemActionSelectionItemInfo<long>
            {
                Value = i.Key,
                Text = i.Value.Text,
                Image = i.Value.Image,
            }).ToArray();

            // This repeats the LoadData default so the status picker shows a selection even if it
            // is built before any data is loaded.
            if (this.widgetSettings.StatusFilterKindId == 0 && this.info.FilterStatusCaptions.Any())
            {
                this.widgetSettings.StatusFilterKindId = this.info.FilterStatusCaptions.First().Key;
            }

            yield return new DesktopItemActionSelectionInfo
            {
                Items = statusItems,
                SelectedItem = statusItems.FirstOrDefault(i => i.Value == this.widgetSettings.StatusFilterKindId),
                Action = async (s, item) =>
                {
                    // This re-queries inline rather than calling LoadData, so the status default
                    // step is skipped here. It runs inside the interactive wrapper because of
                    // that.
                    await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                    {
                        this.widgetSettings.StatusFilterKindId = (s as DesktopItemActionSelectionItemInfo<long>).Value;
                        var items = await this.info.GetItemsFunc.Invoke(i, this.widgetSettings.PeriodFilterKind, this.widgetSettings.StatusFilterKindId);
                        this.SafeInvoke(c =>
                        {
                            this.gridView.Model = items;
                        });
                    });
                },
                Image = info.FilterIcon,
            };

            yield return new DesktopItemActionButtonInfo
            {
                Image = this.info.CreateOpportunityCaption.Image,
                Text = this.info.CreateOpportunityCaption.Text,
                Action = async (s, e) =>
                {
                    await this.info.BusinessItem.ExecuteAsInteractiveAsync(async i =>
                    {
                        await this.info.CreateOpportunityAction.Invoke(i);
                    });
                }, 
            };
        }

        /// <summary>
        /// This saves the current grid layout as UTF-8 text into the settings, the mirror of the
        /// restore in GridViewInit, and then passes the whole settings object, filters included, to
        /// the save delegate.
        /// </summary>
        public void SaveWidgetSettings()
        {
            using (var stream = new System.IO.MemoryStream())
            {
                this.gridView.SaveLayoutToStream(stream);
                this.widgetSettings.GridLayout = Encoding.UTF8.GetString(stream.ToArray());
                this.info.SaveWidgetSettingsAction.Invoke(this.widgetSettings);
            }
        }
    }
}
