using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.BW2Client.Extensions.MenuActions
{
    /// <summary>
    /// Base info for all hosts and items in that host
    /// </summary>
    public abstract class MenuActionsBaseItemInfo
    {
        /// <summary>
        /// uri that represents tree-path to item
        /// </summary>
        public string URI { get; set; }
        /// <summary>
        /// item's text
        /// </summary>
        public string Text { get; set; }
        /// <summary>
        /// item's image
        /// </summary>
        public Image Image { get; set; }
        /// <summary>
        /// item's image for large style of controls
        /// </summary>
        public Image LargeImage { get; set; }
    }

    /// <summary>
    /// Base info for every collection
    /// </summary>
    public abstract class MenuActionsBaseLinkedHostInfo : MenuActionsBaseItemInfo
    {
        /// <summary>
        /// links to all items in this host
        /// </summary>
        public IDictionary<string, IMenuActionsItemLink> Links { get; set; }
    }

    /// <summary>
    /// Menu item with toggle(checked) state
    /// </summary>
    public class MenuActionsCheckedButtonInfo : MenuActionsBaseItemInfo, IMenuActionsItemLink
    {
        /// <summary>
        /// Raised by SetChecked so the ribbon control can update its toggle state.
        /// </summary>
        public event Action<bool> OnCheckedChanged;

        /// <summary>
        /// Menu item's action
        /// </summary>
        /// <remarks>
        /// Action's 1st parameter is object that implements IInteractive interface,
        /// 2nd parameter is a key of menu item
        /// </remarks>
        public Func<IInteractive, string, bool, Task> Action { get; set; }

        /// <summary>
        /// Menu item's key
        /// </summary>
        public string ActionKey { get; set; }

        /// <summary>
        /// Menu item's fullpath excluded parent
        ///    e.g: InquiryNew or InquiryNew\DropDownNew
        /// </summary>
        public string MenuItemFullKey { get; set; }

        /// <summary>
        /// Indicates if this item is now toggled or not
        /// </summary>
        public bool Checked { get; set; }

        /// <summary>
        /// Items with same number
        /// are considered to be mutually exclusive, 
        /// i.e. only one of them can be checked
        /// </summary>
        public int GroupIndex { get; set; }

        /// <summary>
        /// This only raises OnCheckedChanged; it does not change the Checked property.
        /// </summary>
        public void SetChecked(bool value)
        {
            OnCheckedChanged?.Invoke(value);
        }
    }

    /// <summary>
    /// Plain menu item info
    /// </summary>
    public class MenuActionsButtonInfo : MenuActionsBaseItemInfo, IMenuActionsItemLink
    {
        /// <summary>
        /// Menu item's fullpath excluded parent
        ///    e.g: InquiryNew or InquiryNew\DropDownNew
        /// </summary>
        public string MenuItemFullKey { get; set; }

        /// <summary>
        /// Menu item's key
        /// </summary>
        public string ActionKey { get; set; }

        /// <summary>
        /// Menu item's action
        /// </summary>
        /// <remarks>
        /// Action's 1st parameter is object that implements IInteractive interface,
        /// 2nd parameter is a key of menu item
        /// </remarks>
        public Func<IInteractive, string, Task> Action { get; set; }

    }

    /// <summary>
    /// Group of menu items
    /// </summary>
    public class MenuActionsGroupInfo : MenuActionsBaseLinkedHostInfo
    {
        /// <summary>
        /// The ability to minimize the group
        /// </summary>
        public bool? AllowMinimize { get; set; }

        /// <summary>
        /// The ability to reduce size of buttons
        /// </summary>
        public bool? AllowReduce { get; set; }
    }

    /// <summary>
    /// Page of tabpage
    /// </summary>
    public class MenuActionsPageInfo : MenuActionsBaseItemInfo
    {
        /// <summary>
        /// Collection of groups of controls
        /// </summary>
        public IDictionary<string, MenuActionsGroupInfo> Groups { get; set; }
    }

    /// <summary>
    /// Info of list of buttons in popup
    /// </summary>
    public class MenuActionsSubInfo : MenuActionsBaseLinkedHostInfo, IMenuActionsItemLink
    {
    }
		
}
