/*
 * Configuration handed to the expenses widget: column captions, icons, a link font, and the
 * callbacks it calls to fetch items for a status filter, open or create an expense, and read or
 * store its settings.
 */
using OblaTec.BW2Browser;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer
{
    public class MyExpensesViewInfo : DesktopItemViewInfo
    {
        public MyExpensesViewInfo()
        { }

        public MyExpensesViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem) : base(desktopItem, navigationItem)
        {
        }

        public String SubjectCaption { get; set; }
        public String AnswersCount { get; set; }
        public IDictionary<ExpensesWidgetFilter, CaptionInfo> FilterStatusCaptions { get; set; }
        /// <summary>
        /// Called with the interactive context and the selected status; the returned collection
        /// becomes the grid model.
        /// </summary>
        public Func<IInteractive, ExpensesWidgetFilter, Task<ICollection<MyExpensesItemInfo>>> GetItemsFunc { get; set; }
        public CaptionInfo CreateExpensesCaption { get; set; }
        public Func<IInteractive, Task> CreateExpensesAction { get; set; }
        public Func<IInteractive, MyExpensesItemInfo, Task> OpenItemAction { get; set; }
        public Image FilterIcon { get; set; }
        public Font ColLinkFont { get; set; }
        /// <summary>
        /// Maps a row to the value shown in the amount column.
        /// </summary>
        public Func<Object, Object> ExpenseAmounColDataFunc { get; set; }
        public String DateColCaption { get; set; }
        public String TextColCaption { get; set; }
        public String AmoutColCaption { get; set; }
        public String CurrencyColCaption { get; set; }
        /// <summary>
        /// Receives the settings object, including its serialized grid layout, when the widget
        /// saves.
        /// </summary>
        public Action<MyExpensesSettingsInfo> SaveWidgetSettingsAction { get; set; }
        /// <summary>
        /// Called once when the widget is initialised; the returned object is then mutated in
        /// place.
        /// </summary>
        public Func<MyExpensesSettingsInfo> GetWidgetSettingsFunc { get; set; }       
    }
}
