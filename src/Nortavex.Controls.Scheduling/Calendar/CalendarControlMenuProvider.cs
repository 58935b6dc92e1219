/*
 * Exposes the calendar's menu entries to the host through IMenuProvider. The constructor hooks two
 * calendar events and takes every supported key off the calendar toolbar, so these entries are
 * reached through GetMenus instead of the toolbar. GetMenus reads them from
 * calendarControl.MenuItem in the order of GetSupportedMenuKeys. MenuChanged fires only when the
 * selected item id really changes, which tells the host to ask for menus again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.Controls;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls.Calendar
{
    public class CalendarControlMenuProvider : IMenuProvider
    {
        private readonly CalendarControl calendarControl;
        /// <summary>
        /// Last selected id seen by the change handler; it starts at 0, so a change event while
        /// nothing is selected raises no MenuChanged.
        /// </summary>
        private long currentSelectId;

        public CalendarControlMenuProvider(CalendarControl calendar)
        {
            calendarControl = calendar ?? throw new ArgumentNullException(nameof(calendar));
            calendarControl.SelectedItemIDChanged += OnCalendarControlSelectedItemIdChanged;
            calendarControl.FilterToolBar.VisibilityChanged += OnFilterToolBarVisibilityChanged;
            RemoveSupportedMenuKeysFromToolbar();
        }

        public event IMenuProvider.MenuChangedEventHandler MenuChanged;

        public IEnumerable<MenuItem> GetMenus()
        {
            // A missing container or data provider counts as closed, because of the ?? true, and
            // ends the call with a cancellation instead of an empty list.
            if (calendarControl.Container?.ControlDataProvider?.IsClosed ?? true)
            {
                throw new OblaTec.BW2Browser.BusinessObjects.BW2CancelledException("Item was closed");
            }

            long itemId = calendarControl.SelectedItemID;
            List<MenuItem> supportedMenus = new List<MenuItem>();
            // Id 0 means no appointment is selected, so entries that need an item
            // ("ObjectActions", "Delete", "Open") are left out.
            if (itemId == 0)
            {
                supportedMenus.AddRange(GetSupportedMenuKeys()
                    .Where(menuKey => calendarControl.MenuItem.get_Item(menuKey) != null 
                                      && menuKey != "ObjectActions" 
                                      && menuKey != "Delete"
                                      && menuKey != "Open")
                    .Select(menuKey => calendarControl.MenuItem.get_Item(menuKey)));
                return supportedMenus;
            }
            // FillActions for the selected item runs before the lookup, so the entries read below
            // are the ones that stand after it.
            calendarControl.FillActions(false, calendarControl.SelectedItem);
            // Keys with no entry in calendarControl.MenuItem are skipped, so the result may hold
            // fewer items than there are keys.
            supportedMenus.AddRange(GetSupportedMenuKeys().Where(menuKey => calendarControl.MenuItem.get_Item(menuKey) != null).Select(menuKey => calendarControl.MenuItem.get_Item(menuKey)));
            return supportedMenus;
        }

        /// <summary>
        /// A new list is built on each call; the order here is the order of the returned menus.
        /// </summary>
        public IEnumerable<string> GetSupportedMenuKeys()
        {
            return new List<string>
            {
                "DropDownNew",
                "NewItem",
                "Delete",
                "Print",
                "Today",
                "JumpToDate",
                "1day",
                "5days",
                "7days",
                "MonthView",
                "ExportAppointments",
                "ImportAppointments",
                "ObjectActions"
            };
        }

        public string GetOwnerBusinessObjectGuid()
        {
            // Container is dereferenced without a null check; only a missing BusinessItem yields
            // null.
            return calendarControl.Container.BusinessItem?.BusinessObject.GUID;
        }

        private void OnCalendarControlSelectedItemIdChanged(OblaTec.BW2Browser.Forms.Control sender, long newId)
        {
            // The newId argument is ignored; the control's current SelectedItemID is compared with
            // the last value seen.
            if (calendarControl.SelectedItemID == currentSelectId)
            {
                return;
            }
            currentSelectId = calendarControl.SelectedItemID;
            MenuChanged?.Invoke(this, EventArgs.Empty);
        }

        private void OnFilterToolBarVisibilityChanged(FilterToolbar tb, bool Visible)
        {
            // Runs the removal again each time the filter toolbar is shown or hidden.
            RemoveSupportedMenuKeysFromToolbar();
        }

        private void RemoveSupportedMenuKeysFromToolbar()
        {
            ToolBar toolBar = calendarControl?.ToolBar;
            // Nothing is removed until the toolbar sits in a hosted container.
            if (toolBar?.Container?.Host == null)
            {
                return;
            }
            foreach (string menuKey in GetSupportedMenuKeys())
            {
                MenuItem menu = toolBar[menuKey];
                if (menu != null)
                {
                    toolBar.Remove(menu);
                }
            }
            // Runs after all removals, so separators left next to removed items are cleaned up in
            // one pass.
            toolBar.CleanUpSeparators();
        }
    }
}
