/*
 * Builds a three-column panel of statistics widgets, each a group box with filter combo boxes and
 * a chart or grid, and loads their data through the delegates of the StatisticsViewInfo passed to
 * Init. The Load event and ItemRefresh run ReloadData, which reads the stored settings and refills
 * the combo boxes with the loading flag set, so their change handlers stay idle. It then loads
 * each widget in turn. After that, each selection change reloads only its own widget and writes
 * the choice into settings, which Close hands back to the host. Without Init before Load,
 * ReloadData returns at once and the view stays empty until ItemRefresh.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using DevExpress.XtraCharts;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Views.Grid;
using OblaTec.BW2Browser.Controls;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.Controls.MenuActions;

namespace Nortavex.Controls.PortalAdministration.StatisticsOverview
{
    /// <summary>
    /// The portal statistics overview: concurrent users over the chosen period as a line chart,
    /// the database space taken per user (or in total) and the connection latency per user. The
    /// chosen periods and users are kept in the user settings.
    /// </summary>
    internal class StatisticsView : UserControl, IStatisticsView
    {
        private readonly ComboBox concurrentPeriod = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Top };
        private readonly ChartControl concurrentChart = new ChartControl { Dock = DockStyle.Fill };
        private readonly ComboBox dbInfoUser = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Top };
        private readonly System.Windows.Forms.Label dbInfoTotal = new System.Windows.Forms.Label { Dock = DockStyle.Bottom, AutoSize = false, Height = 36 };
        private readonly GridControl dbInfoGrid = new GridControl { Dock = DockStyle.Fill };
        private readonly ComboBox latencyPeriod = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Top };
        private readonly ComboBox latencyUser = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Dock = DockStyle.Top };
        private readonly GridControl latencyGrid = new GridControl { Dock = DockStyle.Fill };
        private StatisticsViewInfo info;
        private StatisticsUserSettingsInfo settings = new StatisticsUserSettingsInfo();
        /// <summary>
        /// True while combo boxes are refilled; every Load method returns at once while it is set,
        /// so selections made in code start no data loads.
        /// </summary>
        private bool loading;

        public StatisticsView()
        {
            dbInfoGrid.MainView = new GridView(dbInfoGrid) { OptionsBehavior = { Editable = false } };
            latencyGrid.MainView = new GridView(latencyGrid) { OptionsBehavior = { Editable = false } };
            var table = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 3, RowCount = 1 };
            for (var i = 0; i < 3; i++)
            {
                // Three columns of equal width, one per widget.
                table.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f / 3));
            }

            // The Fill control is passed first because WinForms docks controls in reverse order of
            // addition, so the chart or grid takes the space left after the Top and Bottom
            // controls are placed.
            table.Controls.Add(Group(out var concurrentGroup, concurrentChart, concurrentPeriod), 0, 0);
            table.Controls.Add(Group(out var dbInfoGroup, dbInfoGrid, dbInfoTotal, dbInfoUser), 1, 0);
            table.Controls.Add(Group(out var latencyGroup, latencyGrid, latencyUser, latencyPeriod), 2, 0);
            ConcurrentGroup = concurrentGroup;
            DBInfoGroup = dbInfoGroup;
            LatencyGroup = latencyGroup;
            Controls.Add(table);

            concurrentPeriod.SelectedIndexChanged += async (s, e) => await LoadConcurrentUsers();
            dbInfoUser.SelectedIndexChanged += async (s, e) => await LoadDBInfo();
            // A latency period change first fetches that period's user list, then loads the
            // latency rows.
            latencyPeriod.SelectedIndexChanged += async (s, e) => await LoadLatencyUsers();
            latencyUser.SelectedIndexChanged += async (s, e) => await LoadLatency();
            Load += async (s, e) => await ReloadData();
        }

        private GroupBox ConcurrentGroup { get; }

        private GroupBox DBInfoGroup { get; }

        private GroupBox LatencyGroup { get; }

        public void Init(StatisticsViewInfo statisticsViewInfo)
        {
            info = statisticsViewInfo;
            ConcurrentGroup.Text = info.StatisticsCaptions?.ConcurrentGroupName;
            DBInfoGroup.Text = info.StatisticsCaptions?.DBInfoGroupName;
            LatencyGroup.Text = info.StatisticsCaptions?.LatencyGroupName;
        }

        public void Show(Control parent)
        {
            // The parent is docked too, so the view fills the host area and not only the parent.
            parent.Dock = DockStyle.Fill;
            parent.Controls.Add(this);
            Dock = DockStyle.Fill;
        }

        /// <summary>The chosen periods and users are saved before the view goes away.</summary>
        public void Close()
        {
            // Settings go back to the host before Dispose, and OnCloseAction runs after the view
            // is detached from its parent.
            info?.SaveWidgetSettingsAction?.Invoke(settings);
            Parent = null;
            info?.OnCloseAction?.Invoke();
            Dispose();
        }

        public void DoKeyUp(KeyEventArgs e)
        {
        }

        public void DoKeyDown(KeyEventArgs e)
        {
        }

        public string GetBusinessObjectGuid() => null;

        public string GetIdColumn() => null;

        public IMenuProvider GetMenuProvider() => null;

        public IMenuActionsController GetMenuActionsController() => null;

        public async void ItemRefresh()
        {
            await ReloadData();
        }

        /// <summary>
        /// The same group is returned and assigned to the out parameter, so one expression both
        /// adds it to the table and keeps a reference.
        /// </summary>
        private static GroupBox Group(out GroupBox group, params Control[] controls)
        {
            group = new GroupBox { Dock = DockStyle.Fill };
            foreach (var control in controls)
            {
                group.Controls.Add(control);
            }

            return group;
        }

        /// <summary>Fills the filters from the stored settings, then loads the three parts.</summary>
        private async Task ReloadData()
        {
            if (info == null)
            {
                return;
            }

            // A missing delegate or a null result gives default settings.
            settings = info.GetWidgetSettingsFunc?.Invoke() ?? new StatisticsUserSettingsInfo();
            // The finally block clears the flag even when fetching the user list throws, so later
            // selection changes still load.
            loading = true;
            try
            {
                Fill(concurrentPeriod, info.PeriodListItems, i => i.Mode == settings.ConcurentUserPeriodFilter);
                Fill(latencyPeriod, info.PeriodListItems, i => i.Mode == settings.LatencyPeriodFilter);
                var users = info.DBInfoUserFilterList == null ? new List<ComboBoxEditItem>() : await info.DBInfoUserFilterList();
                Fill(dbInfoUser, users, i => i.Value == settings.DBInfoUserFilter);
            }
            finally
            {
                loading = false;
            }

            // Loads run one after another; LoadLatencyUsers also refills the latency users and
            // then calls LoadLatency.
            await LoadConcurrentUsers();
            await LoadDBInfo();
            await LoadLatencyUsers();
        }

        private static void Fill<T>(ComboBox combo, IEnumerable<T> items, Func<T, bool> selected)
        {
            combo.Items.Clear();
            foreach (var item in items ?? Enumerable.Empty<T>())
            {
                combo.Items.Add(item);
            }

            var chosen = combo.Items.Cast<T>().FirstOrDefault(selected);
            // Selects the first matching item, else the first item, else -1 when the list is
            // empty. For example, items A and B with no match select index 0. Setting
            // SelectedIndex can raise SelectedIndexChanged, which callers mute with loading.
            combo.SelectedIndex = chosen == null ? (combo.Items.Count > 0 ? 0 : -1) : combo.Items.IndexOf(chosen);
        }

        private async Task LoadConcurrentUsers()
        {
            if (loading || !(concurrentPeriod.SelectedItem is PeriodListItem period) || info.ConcurrentUser_LoadDataFunc == null)
            {
                return;
            }

            // The period is stored before the data call, so it stays in settings even if the load
            // fails.
            settings.ConcurentUserPeriodFilter = period.Mode;
            var data = await info.ConcurrentUser_LoadDataFunc(period.Mode);
            // The series is rebuilt on every load, with Date as the argument and Value as the
            // value.
            concurrentChart.Series.Clear();
            var series = new Series(info.StatisticsCaptions?.ConcurrentGroupName, ViewType.Line)
            {
                ArgumentDataMember = nameof(ConcurrentUserObject.Date),
            };
            series.ValueDataMembers.Add(nameof(ConcurrentUserObject.Value));
            concurrentChart.Series.Add(series);
            // Sorted by date so the line runs in time order.
            concurrentChart.DataSource = data.OrderBy(d => d.Date).ToList();
        }

        /// <summary>The rows of the chosen user (or the total) and the caption of their size.</summary>
        private async Task LoadDBInfo()
        {
            if (loading || !(dbInfoUser.SelectedItem is ComboBoxEditItem user) || info.DBInfo_LoadDataFunc == null)
            {
                return;
            }

            settings.DBInfoUserFilter = user.Value;
            var rows = (await info.DBInfo_LoadDataFunc(user.Value)).ToList();
            dbInfoGrid.DataSource = rows;
            // The total sums the rows: sizes 10 and 20 give an ActualSize of 30, and quotas add up
            // the same way.
            var total = new DBObjectInfo { ActualSize = rows.Sum(r => r.ActualSize), Quota = rows.Sum(r => r.Quota) };
            var captions = info.GetTotalCaptionFunc?.Invoke(total);
            // Non-null total captions go on separate lines. With no caption delegate, or a null
            // result from it, the user caption for the summed size is used.
            dbInfoTotal.Text = captions == null
                ? info.GetUserCaptionFunc?.Invoke(total.ActualSize)
                : string.Join(Environment.NewLine, captions.Where(c => c != null));
        }

        private async Task LoadLatencyUsers()
        {
            if (loading || !(latencyPeriod.SelectedItem is PeriodListItem period))
            {
                return;
            }

            settings.LatencyPeriodFilter = period.Mode;
            var users = info.LatencyUserFilterFunc == null ? new List<ComboBoxEditItem>() : await info.LatencyUserFilterFunc(period.Mode);
            // Mutes latencyUser's change handler during the refill, so LoadLatency runs only once,
            // below.
            loading = true;
            try
            {
                Fill(latencyUser, users, i => i.Value == settings.LatencyUserFilter);
            }
            finally
            {
                loading = false;
            }

            await LoadLatency();
        }

        private async Task LoadLatency()
        {
            if (loading || !(latencyPeriod.SelectedItem is PeriodListItem period) || info.Latency_LoadDataFunc == null)
            {
                return;
            }

            // With no user selected, the current user's id is used and stored as the filter.
            var userId = (latencyUser.SelectedItem as ComboBoxEditItem)?.Value ?? info.CurrentUserId;
            settings.LatencyUserFilter = userId;
            latencyGrid.DataSource = (await info.Latency_LoadDataFunc(period.Mode, userId)).ToList();
        }
    }
}
