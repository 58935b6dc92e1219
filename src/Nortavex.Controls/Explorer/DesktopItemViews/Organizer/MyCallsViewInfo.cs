/*
 * Configuration for a calls widget: column captions, filter captions, images, and delegates for
 * loading, creating, opening and acting on call items. It also holds the functions that read and
 * write the widget's saved settings. Each operation that touches data is a delegate taking an
 * IInteractive, so the host widget decides the interactive context it runs in.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.Explorer.DesktopItemViews.Organizer {
    public class MyCallsViewInfo : DesktopItemViewInfo {
        public MyCallsViewInfo() : base() { }
        public MyCallsViewInfo(IDesktopItem desktopItem, NavigationItemInfo navigationItem) : base(desktopItem, navigationItem) { }

        public string SubjectCaption {
            get;
            set;
        }
        public string StartCaption {
            get;
            set;
        }
        public string PhoneNumberCaption {
            get;
            set;
        }

        /// <summary>
        /// One caption entry per date range the widget offers. The keys are the values that can be
        /// selected and passed to GetItemsFunc.
        /// </summary>
        public IDictionary<Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind.DateRangeFilter, CaptionInfo> FilterCaptions { get; set; }

        public Func<IInteractive, Nortavex.Controls.Explorer.DesktopItemViews.FiltersKind.DateRangeFilter, System.Threading.Tasks.Task<System.Collections.Generic.ICollection<MyCallsItemInfo>>> GetItemsFunc { get; set; }

        public CaptionInfo CreateCallCaption { get; set; }

        public Func<IInteractive, System.Threading.Tasks.Task> CreateCallAction { get; set; }

        public Func<IInteractive, MyCallsItemInfo, Task> OpenItemAction { get; set; }

        /// <summary>
        /// Unlike OpenItemAction, this receives no item, only the interactive context.
        /// </summary>
        public Func<IInteractive, Task> DoCallAction { get; set; }

        /// <summary>
        /// Each caption's text and image label a per-item action; the delegate receives the focused
        /// call item.
        /// </summary>
        public IDictionary<CaptionInfo, Func<IInteractive, MyCallsItemInfo, Task>> ItemActions { get; set; }

        public System.Drawing.Image FilterIcon { get; set; }

        public System.Drawing.Image ContextButtonImage { get; set; }

        public Action<MyCallsSettingsInfo> SaveWidgetSettingsAction { get; set; }

        public Func<MyCallsSettingsInfo> GetWidgetSettingsFunc { get; set; }
    }
}
