/*
 * Drives a widget that lists the current user's sales trips that are not yet completed, filtered
 * by a date range. Init builds one SQL condition per DateRangeFilter value from today's date and
 * stores them. GetItems later picks the condition for the view's chosen filter, so Init must run
 * before any load. GetInfo wires the view to GetItems, to opening and creating trips, and to two
 * context actions. SetClosed marks a trip completed, which drops it from later loads, and
 * ShowTripOnMap opens the trip and shows it on a map.
 */
using OblaTec.BW2Browser;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using Nortavex.Business.Erp.RoutePlans;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.Explorer.DesktopItemViews;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales;
using Nortavex.ObjectModel;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using OblaTec.BW2Browser.BusinessObjects;
using Microsoft.VisualBasic;
using System.Drawing;

namespace Nortavex.Business.Common.Explorer.DesktopItemControllers.MarketingAndSales
{
    /// <summary>
    /// An implementation of the IMySalesTripsController interface that is used to sales widget manipulation.
    /// </summary>
    internal class MySalesTripsController : MyDeskBaseController<MySalesTripsViewInfo, MySalesTripsItemInfo>, IMySalesTripsController
    {
        private readonly IMySalesTripsDesktopItem desktopItem;

        /// <summary>
        /// SQL conditions keyed by date range, built once in Init from the date at that moment. The
        /// lookup in GetItems throws if the field is still null or if a filter value has no entry.
        /// </summary>
        private IDictionary<DateRangeFilter, string> filterConditions;

        protected override long BusinessObjectId => Constants.Sales.Objects.SalesTripList.Id;

        protected override string ItemBOGuid => Constants.Sales.Objects.SalesTrip.Guid;

        /// <summary>
        /// Key under which this widget's user settings are stored and read through the base class
        /// helpers.
        /// </summary>
        private readonly string WidgetSettingsKey = "MySalesTrips_WidgetUserSetting";
        public MySalesTripsController(IMySalesTripsDesktopItem desktopItem)
        {
            this.desktopItem = desktopItem;
        }

        protected override DesktopItemInfo GetDesktopItem(NavigationItemInfo navigationItem)
        {
            desktopItem.Init(GetInfo());
            return new DesktopItemInfo(desktopItem, navigationItem)
            {
                Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.ServiceManagement.MySalesTripsCaption"),
                ItemGuid = ItemBOGuid
            };
        }

        public override async Task<IDesktopItemController<MySalesTripsViewInfo>> Init(BusinessItem businessItem, DesktopItemDataProvider dataProvider)
        {
            var start = DateTime.Today;
            // DayOfWeek counts from Sunday as zero, so this steps back to the Sunday on or before
            // today; on a Wednesday it goes back three days, and on a Sunday it stays on today.
            var weekStart = start.AddDays(-((int)DateTime.Today.DayOfWeek));
            // weekEnd is the next Sunday. BETWEEN includes both ends, so the Current range spans
            // eight days and the Next range starts the day after it.
            var weekEnd = weekStart.AddDays(7);
            // Today also matches every earlier date, so overdue open trips show under it. With
            // weekStart as day 0, ThisWeek covers days 0 to 7, NextWeek days 8 to 14 and
            // LaterNextWeek day 15 onward, with no gap between ranges. The column is cast to DATE,
            // so the time of day is ignored.
            filterConditions =
                new Dictionary<DateRangeFilter, string>
                {
                    { DateRangeFilter.Today, $"CAST(SalesRoutePlan_Date AS DATE) <= {businessItem.Portal.DBHelper.GetTimeStamp(DateTime.Today, DateFormat.ShortDate)}" },
                    { DateRangeFilter.ThisWeek, $"CAST(SalesRoutePlan_Date AS DATE) BETWEEN {businessItem.Portal.DBHelper.GetTimeStamp(weekStart, DateFormat.ShortDate)} AND {businessItem.Portal.DBHelper.GetTimeStamp(weekEnd, DateFormat.ShortDate)}" },
                    { DateRangeFilter.NextWeek, $"CAST(SalesRoutePlan_Date AS DATE) BETWEEN {businessItem.Portal.DBHelper.GetTimeStamp(weekStart.AddDays(8), DateFormat.ShortDate)} AND {businessItem.Portal.DBHelper.GetTimeStamp(weekEnd.AddDays(7), DateFormat.ShortDate)}"},
                    { DateRangeFilter.LaterNextWeek, $"CAST(SalesRoutePlan_Date AS DATE) > {businessItem.Portal.DBHelper.GetTimeStamp(weekEnd.AddDays(7), DateFormat.ShortDate)}"},
                };

            return await base.Init(businessItem, dataProvider);
        }

        private MySalesTripsViewInfo GetInfo()
        {
            // Each trip offers two context actions, keyed by their translated captions.
            return new MySalesTripsViewInfo
            {
                BusinessItem = this.BusinessItem,
                GetItemsFunc = GetItems,
                FilterCaptions = GetDefaultFilters(),
                FilterIcon = BusinessItem.Portal.Images.GetImage("WidgetFilter", new Size(16, 16)),
                OpenItemAction = OpenItem,
                CreateSalesTripAction = CreateItem,
                CreateSalesTripCaption = new CaptionInfo
                {
                    Text = string.Empty,
                    Image = BusinessItem.Portal.Images.GetImage("WidgetAddItem", new Size(16, 16))
                },
                ItemActions = new Dictionary<CaptionInfo, Func<IInteractive, MySalesTripsItemInfo, Task>>
                {
                    {
                        new CaptionInfo
                        {
                            Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MySalesTrips.SetCompleted")
                        },
                        SetClosed
                    },
                    {
                        new CaptionInfo
                        {
                            Text = BusinessItem.Portal.Translation.GetTranslationText("Widgets.MySalesTrips.ShowTripOnMap")
                        },
                        ShowTripOnMap
                    }
                },
                ContextButtonImage = BusinessItem.Portal.Images.GetImage("MenuMoreV", new Size(16, 16)),
                GetWidgetSettingsFunc = () => base.GetWidgetSettings<MySalesTripsSettingsInfo>(this.WidgetSettingsKey),
                SaveWidgetSettingsAction = (MySalesTripsSettingsInfo settObj) => base.SaveWidgetSettings(settObj, this.WidgetSettingsKey),
            };
        }

        private async Task ShowTripOnMap(IInteractive interactive, MySalesTripsItemInfo item)
        {
            // Declared outside the try so the finally block can close the trip if opening it,
            // showing it on the map or closing it throws partway.
            SalesTrip salesTrip = null;
            try
            {
                // Opened in normal style rather than for write, since only SetClosed changes a
                // trip.
                salesTrip = BusinessItem.OpenItem(item.ItemId.Id, item.ItemId.Boid, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.Normal) as SalesTrip;
                salesTrip.ShowOnGoogleMap();
                salesTrip.Close();
            }
            finally
            {
                // Also reached on success, where the trip is already closed and this check skips a
                // second close.
                if (!OblaTec.BW2Browser.BusinessObjects.BusinessItem.IsNullOrClosed(salesTrip))
                    salesTrip.Close();
            }
            // The body runs synchronously; awaiting a completed task only lets the method fit the
            // async Task signature that ItemActions expects.
            await Task.CompletedTask;
        }

        private async Task SetClosed(IInteractive interactive, MySalesTripsItemInfo item)
        {
            OblaTec.BW2Browser.BusinessObjects.BusinessItem businessItem = null;
            try
            {
                // Opened for write because its status property is changed and saved.
                businessItem = BusinessItem.OpenItem(item.ItemId.Id, item.ItemId.Boid, OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite);
                // Once the completed status is set, GetItems, which excludes that status, no
                // longer returns this trip.
                businessItem.Properties["SalesRoutePlan_Status_Dimension_ID"].Value = Constants.Sales.Dimensions.SalesTourItemStatusCompleted.Id;
                businessItem.SaveAndClose();
            }
            finally
            {
                // Closes the item only when SaveAndClose did not finish, for example when the save
                // throws.
                if (!OblaTec.BW2Browser.BusinessObjects.BusinessItem.IsNullOrClosed(businessItem))
                    businessItem.Close();
            }
            await Task.CompletedTask;
        }

        private async Task<ICollection<MySalesTripsItemInfo>> GetItems(IInteractive interactive,
            DateRangeFilter filterKind)
        {
            // The doubled braces leave a literal {CurrentUserID} token in the text for ReplaceSQL,
            // while the completed status ID and the chosen date condition are inserted directly.
            var sqlTemplate =
                $@"
                        SELECT 
                       [SalesRoutePlan_ID]
                      ,[SalesRoutePlan_BOID]
                      ,[SalesRoutePlan_Name]                      
                      ,[SalesRoutePlan_Date]                      

                        FROM terpSalesRoutesPlans
                        WHERE 
                            SalesRoutePlan_Personnel_ID = [{{CurrentUserID}}] AND
                            SalesRoutePlan_Status_Dimension_ID <> {Constants.Sales.Dimensions.SalesTourItemStatusCompleted.Id} AND
                            ({filterConditions[filterKind]}) ";
            var rows = (await BusinessItem.Portal.GetTableAsync(this.BusinessItem.ReplaceSQL(sqlTemplate, false))).GetTableRows();

            // Each row becomes an item whose ID pairs the record ID with its business object ID,
            // which SetClosed and ShowTripOnMap pass to OpenItem.
            return rows.Select(row => new MySalesTripsItemInfo
            {
                ItemId = new ItemUniqueId(Convert.ToInt64(row["SalesRoutePlan_ID"]), Convert.ToInt64(row["SalesRoutePlan_BOID"])),
                Name = row["SalesRoutePlan_Name"]?.ToString(),
                Date = Convert.ToDateTime(row["SalesRoutePlan_Date"])
            }).ToList();
        }
    }
}
