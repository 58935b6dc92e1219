/*
 * Adds an optional end time and a status, given as both text and numeric id, to a desk item.
 */
using System;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer {
    public class MyActivityItemInfo : MyDeskItemInfo {

        /// <summary>
        /// Null means no end time. The tasks card binds its "End" column to this property by name.
        /// </summary>
        public DateTime? End {
            get;
            set;
        }

        public string Status

        {
            get;
            set;
        }
        
        public long StatusId

        {
            get;
            set;
        }
    }
}
