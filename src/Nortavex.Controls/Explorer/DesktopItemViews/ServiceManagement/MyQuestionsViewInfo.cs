using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    /// <summary>
    /// Display settings and callbacks for the questions widget. The widget invokes the delegates
    /// and the host supplies them, so an unset delegate is only a problem once the widget calls it.
    /// </summary>
    public class MyQuestionsViewInfo : DesktopItemViewInfo
    {
        /// <summary>
        /// The parameterless constructor leaves the base without a desktop item or navigation item.
        /// </summary>
        public MyQuestionsViewInfo() { }
        public MyQuestionsViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem) : base(desktopItem, navigationItem) { }
        /// <summary>
        /// Caption for selected subject title
        /// </summary>
        public string SubjectCaption { get; set; }
        /// <summary>
        /// Caption for answers summary section 
        /// </summary>
        public string AnswersCount { get; set; }
        /// <summary>
        /// Collection of question filters (key) and captions (value)
        /// </summary>
        public IDictionary<QuestionsWidgetFilter, CaptionInfo> FilterCaptions { get; set; }
        /// <summary>
        /// Returns collection of questions based on selected filter
        /// </summary>
        public Func<IInteractive, QuestionsWidgetFilter, Task<ICollection<MyQuestionsItemInfo>>> GetItemsFunc { get; set; }
        /// <summary>
        /// Create question button caption
        /// </summary>
        public CaptionInfo CreateQuestionCaption { get; set; }
        /// <summary>
        /// Invoke job-questions create form
        /// </summary>
        public Func<IInteractive, Task> CreateQuestionAction { get; set; }
        /// <summary>
        /// Open view item form
        /// </summary>
        public Func<IInteractive, MyQuestionsItemInfo, Task> OpenItemAction { get; set; }
        /// <summary>
        /// Filter icon
        /// </summary>
        public Image FilterIcon { get; set; }
        /// <summary>
        /// Expression to format summary row data in cardview control
        /// </summary>
        public Func<object, object> QuestionSummaryRowDataFunc { get; set; }
        /// <summary>
        /// Invoke save widget settings
        /// </summary>
        public Action<MyQuestionsSettingsInfo> SaveWidgetSettingsAction { get; set; }
        /// <summary>
        /// Invoke get widget settings
        /// </summary>
        public Func<MyQuestionsSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }
}
