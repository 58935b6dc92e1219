/*
 * Builds the statistics overview widget for portal administration and supplies its data:
 * concurrent-user counts, connection latency per user, and database space per user or in total.
 * GetView first stores SQL date filters for the 24-hour and 60-day periods in two dictionaries,
 * then hands the view a set of callbacks. The view calls those loaders later, and the
 * concurrent-user and latency loaders index the dictionaries by the period they receive. Each
 * loader builds SQL text, passes it through ReplaceSQL, runs it with Portal.GetTableAsync and
 * turns the rows into view objects, taking display names from the portal cache. Widget settings
 * are read and saved under one shared key.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.Controls.Explorer;
using System.Web;
using Nortavex.Utils;
using Nortavex.Workflows;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Common;
using System.Data;
using Nortavex.Controls;
using Microsoft.VisualBasic;
using Nortavex.Controls.PortalAdministration;
using Nortavex.Controls.PortalAdministration.StatisticsOverview;

namespace Nortavex.Business.PortalAdministration
{
    public class StatisticsOverviewItem : OverviewBaseItem
    {
        /// <summary>
        /// Used with string.Format for the text captions; with N2, an English culture renders
        /// 1234.5 as 1,234.50.
        /// </summary>
        readonly string diskSpaceDisplayFormat = "{0:N2}";
        /// <summary>
        /// Handed to the view unchanged for the chart labels; this class never passes it to
        /// string.Format.
        /// </summary>
        readonly string diskSpaceChartDisplayFormat = "{V:n2} MB";

        /// <summary>
        /// Map each period to a WHERE fragment; GetView fills them and the data loaders read them,
        /// so GetView has to run before any loader.
        /// </summary>
        private Dictionary<PeriodMode, string> concurentUsersPeriodFilterDic = new Dictionary<PeriodMode, string>();
        private Dictionary<PeriodMode, string> latencyPeriodFilterDic = new Dictionary<PeriodMode, string>();
        /// <summary>
        /// Caption and key of the all-users entry in the database list; it is also compared with a
        /// row's caption to pick the license quota.
        /// </summary>
        private const string TotalKey = "Total";

        /// <summary>
        /// Key under which the widget settings are both loaded and saved.
        /// </summary>
        public const string StatisticsUserSettingsKey = "StatisticsUserSettingsInfo";

        public override string SingleSettingsFormKey => "CurrentActivitiesOverview_SingleFormKey";

        public override async Task<INavigationItemView> GetView()
        {
            IStatisticsView widget = ContainerFactory.GetItem<IStatisticsView>();
            // The 24-hour window runs from exactly now minus 24 hours to now, using full
            // timestamps, while the 60-day window is built from midnight dates in short format.
            var now = DateTime.Now;
            var yesterday = now.AddHours(-24);
            var today = System.DateTime.Today;
            var todayMinus60Days = today.AddDays(-60);
            // Add rejects a key already present, so GetView can fill these dictionaries only once
            // per instance.
            concurentUsersPeriodFilterDic.Add(PeriodMode.TwentyFourHours, " ServerStatistic_Date >= " + Portal.DBHelper.GetTimeStamp(yesterday, DateFormat.LongDate) + " and ServerStatistic_Date <= " + Portal.DBHelper.GetTimeStamp(now, DateFormat.LongDate));
            concurentUsersPeriodFilterDic.Add(PeriodMode.SixtyDays, " ServerStatistic_Date >= " + Portal.DBHelper.GetTimeStamp(todayMinus60Days, DateFormat.ShortDate) + " and ServerStatistic_Date <= " + Portal.DBHelper.GetTimeStamp(today, DateFormat.ShortDate));

            latencyPeriodFilterDic.Add(PeriodMode.TwentyFourHours, " ConnectionLatency_Date >= " + Portal.DBHelper.GetTimeStamp(yesterday, DateFormat.LongDate) + " and ConnectionLatency_Date <= " + Portal.DBHelper.GetTimeStamp(now, DateFormat.LongDate));
            latencyPeriodFilterDic.Add(PeriodMode.SixtyDays, " ConnectionLatency_Date >= " + Portal.DBHelper.GetTimeStamp(todayMinus60Days, DateFormat.ShortDate) + " and ConnectionLatency_Date <= " + Portal.DBHelper.GetTimeStamp(today, DateFormat.ShortDate));

            // The view receives only delegates and captions; no data is queried here, and each
            // loader runs when the view asks for it.
            widget.Init(new StatisticsViewInfo
            {
                ConcurrentUser_LoadDataFunc = GetConcurrentUserData,
                Latency_LoadDataFunc = GetLatencyData,
                LatencyUserFilterFunc = GetLatencyUserFilterItems,
                DBInfo_LoadDataFunc = GetDBInfoData,
                OnCloseAction = () => Close(),
                GetWidgetSettingsFunc = () => GetOverviewSettings<StatisticsUserSettingsInfo>(StatisticsUserSettingsKey),
                SaveWidgetSettingsAction = (settObj) => SaveOverviewSettings(settObj, StatisticsUserSettingsKey),
                StatisticsCaptions = new StatisticsItemCaptions()
                {
                    ConcurrentGroupName = Portal.Translation.GetTranslationText("StatisticsViewInfo.ConcurrentUser.GroupName"),
                    DBInfoGroupName = Portal.Translation.GetTranslationText("StatisticsViewInfo.DBInfo.GroupName"),
                    LatencyGroupName = Portal.Translation.GetTranslationText("StatisticsViewInfo.LatencyGroupName.GroupName")
                },
                 PeriodListItems = new List<PeriodListItem>()
                            {
                                new PeriodListItem
                                {
                                    Mode = PeriodMode.SixtyDays,
                                    ItemCaption = Portal.Translation.GetTranslationText("StatisticsViewInfo.PeriodMode.SixtyDays")
                                },
                                new PeriodListItem
                                {
                                    Mode = PeriodMode.TwentyFourHours,
                                    ItemCaption = Portal.Translation.GetTranslationText("StatisticsViewInfo.PeriodMode.TwentyFourHours")
                                }
                            },
                DBInfoUserFilterList = LoadDBInfoUserList,
                GetTotalCaptionFunc = GetTotalCaption,
                GetUserCaptionFunc = GetUserCaption,
                CurrentUserId = Portal.User.ID,
                DiskSpaceChartDisplayFormat = diskSpaceChartDisplayFormat


            });

            return await Task.FromResult(widget);
        }

        /// <summary>
        /// Formats a plain size in MB with the same total caption and two decimals; for example,
        /// 12.5 gives the caption text followed by 12.50 MB.
        /// </summary>
        private string GetUserCaption(decimal total)
        {
            var nameCaption = Portal.Translation.GetTranslationText("StatisticsViewInfo.DBInfo.TotalCaption");
            var totalValue = string.Format(diskSpaceDisplayFormat, total);
            return nameCaption + " " + totalValue + " MB";
        }

        private string[] GetTotalCaption(DBObjectInfo totalObj)
        {
            // Slot 0 always holds the size caption; slot 1 stays null unless the quota is
            // positive, so callers must handle a missing second line.
            var result = new string[2];

            var nameCaption = Portal.Translation.GetTranslationText("StatisticsViewInfo.DBInfo.TotalCaption");
            var totalValue = string.Format(diskSpaceDisplayFormat, totalObj.ActualSize);
            result[0] = nameCaption + " " + totalValue + " MB";

            // The two tests reduce to Quota > 0, so a zero or negative quota shows no quota line.
            if (totalObj.Quota != 0 && totalObj.Quota > 0)
            {
                var nameQuoteCaption = Portal.Translation.GetTranslationText("StatisticsViewInfo.DBInfo.TotalQuoteCaption");
                var totalQuoteValue = string.Format(diskSpaceDisplayFormat, totalObj.Quota);
                result[1] = nameQuoteCaption + " " + totalQuoteValue + " MB";
            }

            return result;
        }

        private async Task<ICollection<ComboBoxEditItem>> LoadDBInfoUserList()
        {
            var result = new List<ComboBoxEditItem>();
            // The -1 value is the id that GetDBInfoData reads as rows with no item id.
            result.Add(new ComboBoxEditItem(TotalKey, -1));
            // Passing -2 loads rows for every item that has an id, and these form the pool of
            // selectable users.
            var allPersonsInfo = await GetDBInfoData(-2);
            if (allPersonsInfo.Any())
            {
                // Rows without a user name are skipped and each name is kept once, with the id of
                // its first row, so two items sharing a display name yield one entry.
                result.AddRange(allPersonsInfo.Where(w => !w.UserName.IsEmpty()).GroupBy(g => g.UserName).Select(g => g.First())
                    .Select(s => new ComboBoxEditItem(s.UserName, s.PersonId)));
            }

            return result;
        }

        private async Task<ICollection<ConcurrentUserObject>> GetConcurrentUserData(PeriodMode periodMode)
        {
            string SQL = "";
            // The 24-hour query returns every raw sample; the 60-day query truncates each date to
            // the day with style 112 (yyyymmdd) and keeps the daily maximum.
            if (periodMode == PeriodMode.TwentyFourHours)
            {
                // Only samples with counter type 1 are read; the period filter comes from the
                // dictionary filled in GetView, and ReplaceSQL processes the finished text before
                // it runs.
                SQL = $@"
                        SELECT ServerStatistic_Date AS Date, ServerStatistic_Value AS Value 
                        FROM tpelriVexStatistics
                        WHERE Serverstatistic_Countertype = 1 
                        And {concurentUsersPeriodFilterDic[periodMode]}                        
                        ";
            }
            else
            {
                SQL = $@"
                        SELECT CAST(CONVERT(NCHAR, ServerStatistic_Date,112) AS DATETIME) AS Date, MAX(ServerStatistic_Value) AS Value 
                        FROM tpelriVexStatistics
                        WHERE Serverstatistic_Countertype = 1 
                        And {concurentUsersPeriodFilterDic[periodMode]}
                        GROUP BY cast(convert(nchar, ServerStatistic_Date,112) AS DATETIME)
                        ";
            }
            var snapshots = (await Portal.GetTableAsync(ReplaceSQL(SQL))).GetTableRows();

            if (Portal == null)
            {
                return new List<ConcurrentUserObject>();
            }

            // Each row becomes a date with an integer count, and ToList materializes the result
            // before it is returned.
            return snapshots.Select(row => new ConcurrentUserObject
            {
                Date = Convert.ToDateTime(row["Date"]),
                Value = Convert.ToInt32(row["Value"])
            }).ToList();
        }
        /// <summary>
        /// personId selects the rows: -1 gives rows with no item id, -2 gives rows of every item,
        /// and any other value gives that single item; keys 0 and 1 are always left out.
        /// </summary>
        private async Task<ICollection<DBObjectInfo>> GetDBInfoData(long personId)
        {
            var filerAddOn = personId == -1 ? " DBLength_Item_ID is null" : string.Format(" DBLength_Item_ID = {0}", personId);
            if (personId == -2)
            {
                filerAddOn = " DBLength_Item_ID is not null";
            }
            filerAddOn += " AND DBLength_Key <> 1 AND DBLength_Key <> 0";
            // Doubled braces escape the interpolated string, so the SQL text holds single-brace
            // Translation and RegistryEntry markers. Size is divided by 1000 in SQL. A row with no
            // item id and key 4 takes its quota from the registry marker; every other row takes
            // the first non-null of the person's activity quota, the person's document quota and
            // the team's activity quota.
            var SQL = $@"
                        SELECT DBLength_ID, 
                        DBLength_Item_ID,
                        (DBLength_Length / 1000) AS DBLength_Length, 
                        DBLength_Key,
                        CASE 
                            WHEN DBLength_Key = 2 THEN '[{{Translation(DBFullTextIndex)}}]' 
                            WHEN DBLength_Key = 3 THEN '[{{Translation(Miscellaneous)}}]' 
                            WHEN DBLength_Key = 4 THEN '[{{Translation(DBTotalSize)}}]' 
                            WHEN DBLength_Key = 5 THEN '[{{Translation(CrmDocumentsNoAttachments)}}]' 
                            WHEN DBLength_Key = 6 THEN '[{{Translation(EmailsWithMimeContent)}}]' 
                            WHEN DBLength_Key = 7 THEN '[{{Translation(*_IsArchived)}}]' 
                            WHEN DBLength_Key = 8 THEN '[{{Translation(Attachments)}}]' 
                            WHEN DBLength_Key = 9 THEN '[{{Translation(Activities)}}]' 
                            WHEN DBLength_Key = 10 THEN '[{{Translation(EmailAttachments)}}]' 
                            WHEN DBLength_Key = 11 THEN '[{{Translation(ActivityAttachments)}}]' 
                                ELSE CONVERT(nvarchar, DBLength_Key) END AS DBLength_Caption, 
                        CASE 
                            WHEN DBLength_Item_ID IS NULL AND DBLength_Key = 4 THEN [{{RegistryEntry(7de0be7d-62c7-4c3e-af4a-219dcdc0bf7e)}}] 
                            ELSE COALESCE (Personnel_ActivitiesQuota, Personnel_DocumentsQuota, Team_ActivitiesQuota) END AS Quota 

                        FROM twofDBLengths 
                        LEFT OUTER JOIN terpPersonnels ON DBLength_Item_ID = Personnel_ID 
                        LEFT OUTER JOIN terpTeams ON DBLength_Item_ID = Team_ID
                        
                        WHERE {filerAddOn}                         
                        ";
            
            var dbLangthInfos = (await Portal.GetTableAsync(ReplaceSQL(SQL))).GetTableRows();

            if (Portal == null)
            {
                return new List<DBObjectInfo>();
            }

            // The license database quota replaces the row quota for rows whose caption equals
            // TotalKey.
            int licenseDbQuota = ClientLicenseChecker.Instance.LicenseInfo.DatabaseQuota;

            // Collects the item ids that have at least one row of nonzero size; every row of an
            // item whose sizes are all zero is then dropped, while zero rows of other items are
            // kept.
            var usersWithData = dbLangthInfos.Where(w => Convert.ToInt64(w["DBLength_Length"]) != 0).GroupBy(g => g["DBLength_Item_ID"]).Select(gs => gs.First()).Select(s => s["DBLength_Item_ID"]).ToList();

            return dbLangthInfos.Where(w => usersWithData.Contains(w["DBLength_Item_ID"])).Select(row =>
            {
                var userId = Convert.ToInt64(row["DBLength_Item_ID"]);

                // The item's class id is resolved so its cached text can serve as the type name.
                var classType = Portal.GetItemBOID(userId);
                var type = row["DBLength_Caption"].ToString();
                return new DBObjectInfo
                {
                    UserName = Portal.Cache.GetItemTextMedium(userId),
                    TypeName = Portal.Cache.GetItemTextMedium(classType),
                    Quota = type == TotalKey ? licenseDbQuota : Convert.ToDecimal(row["Quota"]),
                    ActualSize = RecalcDBSize(Convert.ToDecimal(row["DBLength_Length"])),
                    Data = type,
                    PersonId = userId
                };
            }).ToList();
        }

        /// <summary>
        /// Scales by 1024/1000 and rounds to two places with the default banker's rounding of
        /// Math.Round; 500 becomes 512.00, and 1.2345 becomes 1.26 (from 1.264128).
        /// </summary>
        private decimal RecalcDBSize (decimal baseSize)
        {
            return Convert.ToDecimal(Math.Round((baseSize * 1024 / 1000), 2));
        }

        private async Task<ICollection<LatencyObject>> GetLatencyData(PeriodMode periodMode, long userId)
        {
            // A userId of 0 means all users, through the always-true 1=1 condition.
            var userFilter = userId == 0 ? " 1=1 " : string.Format(" ConnectionLatency_User_ID = {0}", userId);
            string SQL = "";

            if (periodMode == PeriodMode.TwentyFourHours)
            {
                // Integer minutes since the SQL base date are divided by 15 and multiplied back,
                // flooring each time to its quarter hour, so 10:37 falls in the 10:30 bucket; the
                // maximum latency is kept per bucket and user.
                SQL = $@"
                        SELECT MAX(ConnectionLatency_MaxLatency) as MaxLatency, 
                        dateadd(minute,(datediff(minute,0,ConnectionLatency_Date)/15)*15,0) as Date,
                        ConnectionLatency_User_ID

                        FROM tbw2ConnectionsLatencies 
                            WHERE { latencyPeriodFilterDic[periodMode] } AND  { userFilter }
                        GROUP BY dateadd(minute,(datediff(minute,0,ConnectionLatency_Date)/15)*15,0), ConnectionLatency_User_ID
                        
                        ";
            }
            else
            {
                // The 60-day query groups by day and user instead, truncating dates with style
                // 112.
                SQL = $@"
                        SELECT                             
                            CAST(CONVERT(NCHAR, ConnectionLatency_Date,112) AS DATETIME) as Date,
                            Max(ConnectionLatency_MaxLatency) as MaxLatency,
							ConnectionLatency_User_ID
                        FROM tbw2ConnectionsLatencies
                            WHERE { latencyPeriodFilterDic[periodMode] } AND  { userFilter }
						group by CAST(CONVERT(NCHAR, ConnectionLatency_Date,112) AS DATETIME), ConnectionLatency_User_ID
						
                        ";
            }
            var latencyInds = (await Portal.GetTableAsync(ReplaceSQL(SQL))).GetTableRows();

            if (Portal == null)
            {
                return new List<LatencyObject>();
            }

            var result = new List<LatencyObject>();
            foreach (var row in latencyInds)
            {
                var userIdItem = Convert.ToInt64(row["ConnectionLatency_User_ID"]);
                var user = Portal.Cache.GetItemTextMedium(userIdItem);
                // Rows whose cached user text is the service user name are left out of the chart.
                if (user != "BW2BusinessSuiteServiceUser")
                {
                    result.Add(new LatencyObject
                    {
                        User = user,
                        Date = Convert.ToDateTime(row["Date"]),
                        Maximum = Decimal.Round(Convert.ToDecimal(row["MaxLatency"]), 2, MidpointRounding.AwayFromZero)
                    });
                }
            }
            return result;
        }

        private async Task<ICollection<ComboBoxEditItem>> GetLatencyUserFilterItems(PeriodMode periodMode)
        {
            var result = new List<ComboBoxEditItem>();
            // Lists each user id with latency data in the chosen period; no all-users entry is
            // added here.
            var SQL = $@"
                        SELECT 
                             distinct ConnectionLatency_User_ID
                        FROM tbw2ConnectionsLatencies
                            WHERE { latencyPeriodFilterDic[periodMode] }
                        ";
            var latencyInds = (await Portal.GetTableAsync(ReplaceSQL(SQL))).GetTableRows();

            if (Portal == null)
            {
                return new List<ComboBoxEditItem>();
            }
           
            foreach (var row in latencyInds)
            {
                var userId = Convert.ToInt64(row["ConnectionLatency_User_ID"]);
                var user = Portal.Cache.GetItemTextMedium(userId);
                // The service user is dropped by display text, so it never appears as a filter
                // choice; the ids serve as the combo values.
                if (user != "BW2BusinessSuiteServiceUser")
                {
                    result.Add(new ComboBoxEditItem(user, userId));
                }
            }
            return result;
        }
    }
}
