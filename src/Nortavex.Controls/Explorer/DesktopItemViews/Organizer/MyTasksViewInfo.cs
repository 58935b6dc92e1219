/*
 * Configuration consumed by MyTasksDesktopItem: captions for the subject, start and end columns,
 * date-range filter captions, images, and delegates for loading, creating, opening and acting on
 * activity items, plus reading and saving widget settings.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading.Tasks;
using Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer {
    public class MyTasksViewInfo : DesktopItemViewInfo {
        public MyTasksViewInfo() : base() { }
        public MyTasksViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem) : base(desktopItem, navigationItem) { }

        public string SubjectCaption {
            get;
            set;
        }
        public string StartCaption {
            get;
            set;
        }

        public string EndCaption {
            get;
            set;
        }

        /// <summary>
        /// Must include the range stored in the widget settings, because the desktop item picks its
        /// selected entry from these keys with First.
        /// </summary>
        public IDictionary<DateRangeFilter, CaptionInfo> FilterCaptions { get; set; }

        public Func<IInteractive, DateRangeFilter, System.Threading.Tasks.Task<System.Collections.Generic.ICollection<MyActivityItemInfo>>> GetItemsFunc { get; set; }

        public CaptionInfo CreateTaskCaption { get; set; }

        public Func<IInteractive, System.Threading.Tasks.Task> CreateTaskAction { get; set; }

        public Func<IInteractive, MyActivityItemInfo, Task> OpenItemAction { get; set; }

        /// <summary>
        /// Enumeration order sets the order of the action combo items and of their images.
        /// </summary>
        public IDictionary<CaptionInfo, Func<IInteractive, MyActivityItemInfo, Task>> ItemActions { get; set; }

        public Image FilterIcon { get; set; }

        public Image ContextButtonImage { get; set; }

        public Action<MyTasksSettingsInfo> SaveWidgetSettingsAction { get; set; }

        /// <summary>
        /// Called once in MyTasksDesktopItem.Init; the returned object is later passed to
        /// SaveWidgetSettingsAction.
        /// </summary>
        public Func<MyTasksSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }
}
