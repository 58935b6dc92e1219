/*
 * Holds the setup for the opportunities widget: column captions, period and status filter choices
 * with their captions and images, and delegates that fetch rows, create or open an opportunity,
 * format columns, and load or save widget settings. MyOpportunitiesDesktopItem reads from it but
 * never changes it. The caption dictionaries supply the picker entries, and the delegates do all
 * the data access. The parameterless constructor allows property-only setup, and the other passes
 * the desktop item and navigation entry to the base class.
 */
namespace Nortavex.Controls.Explorer.DesktopItemViews.MarketingAndSales
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Drawing;
    using System.Threading.Tasks;
    using System.Windows.Forms;
    using OblaTec.BW2Browser;
    using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;

    public class MyOpportunitiesViewInfo : DesktopItemViewInfo
    {
        public MyOpportunitiesViewInfo()
        {
        }

        public MyOpportunitiesViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem)
           : base(desktopItem, navigationItem)
        {
        }

        public MyOpportunitiesColumnCaptions ColumnsCaptions { get; set; }

        public string SubjectCaption { get; set; }
        
        public string AnswersCount { get; set; }

        public IDictionary<MyOpportunityPeriodFilter, CaptionInfo> FilterPeriodCaptions { get; set; }
        /// <summary>
        /// Status choices keyed by status id. The first key becomes the default when the saved
        /// settings hold 0, so the order of entries matters.
        /// </summary>
        public IDictionary<long, CaptionInfo> FilterStatusCaptions { get; set; }
        /// <summary>
        /// Row source, called with the current period filter and status id taken from the widget
        /// settings.
        /// </summary>
        public Func<IInteractive, MyOpportunityPeriodFilter, long, Task<ICollection<MyOpportunitiesItemInfo>>> GetItemsFunc { get; set; }

        public CaptionInfo CreateOpportunityCaption { get; set; }

        public Func<IInteractive, Task> CreateOpportunityAction { get; set; }

        /// <summary>
        /// A fixed field name, not configurable.
        /// </summary>
        public string OpenItemIdFieldName => "Opportunity_ID";

        public Func<IInteractive, MyOpportunitiesItemInfo, Task> OpenItemAction { get; set; }

        public Image FilterIcon { get; set; }

        public Func<object, object> QuestionSummaryRowDataFunc { get; set; }

        public Font ColLinkFont { get; set; }

        public Func<object, object> PercentValueColDataFunc { get; set; }
        
        public Func<object, object> OpportunityAmoutValueColDataFunc { get; set; }

        public Action<MouseButtons, int, DataRow> GridRowCellClick { get; set; }

        public Action<MyOpportunitiesSettingsInfo> SaveWidgetSettingsAction { get; set; }
        
        /// <summary>
        /// This is called once in Init, and its result is dereferenced right away, so it has to
        /// return an instance.
        /// </summary>
        public Func<MyOpportunitiesSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }
}
