/*
 * Describes a selection action on a desktop widget toolbar: its choices, the current choice,
 * whether it is enabled, and a callback. The callback receives the picked choice and the bar item.
 * The generic choice carries a typed value.
 */
using DevExpress.XtraBars;
using System;
using System.Collections.Generic;

namespace Nortavex.Controls.Explorer
{
    internal class DesktopItemActionSelectionInfo : DesktopItemActionInfo
    {
        public ICollection<DesktopItemActionSelectionItemInfo> Items { get; set; }
        public bool Enabled { get; set; } = true;
        public DesktopItemActionSelectionItemInfo SelectedItem { get; set; }

        public Action<DesktopItemActionSelectionItemInfo, BarItem> Action { get; set; }
        public string Name { get; set; }
    }

    internal class DesktopItemActionSelectionItemInfo : CaptionInfo
    {
    }

    internal class DesktopItemActionSelectionItemInfo<TValue> : DesktopItemActionSelectionItemInfo
    {
        public TValue Value { get; set; }
    }
}
