/*
 * Adjusts the pivot grid's context menus from PopupMenuShowingEventArgs. A menu containing
 * integer-tagged items is restyled and left at that. A menu opened over a data cell gets a
 * localized View Details submenu listing the visible row-area fields whose dimension has a
 * BrowseGuid. Choosing one of those entries passes the field's dimension SQL name to the caller's
 * callback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DevExpress.Utils.Menu;
using DevExpress.XtraPivotGrid;
using Nortavex.Controls.Pivot.Extensions;
using Nortavex.Controls.Pivot.Helpers;

namespace Nortavex.Controls.Pivot.PivotGrid.Helpers
{
    public class PopupMenuHelper
    {
        private readonly ExtendPivotGridControl _pivotGridControl;
        private readonly Func<string, string> _localizeFunc;

        public PopupMenuHelper(ExtendPivotGridControl pivotGridControl, Func<string, string> localizeFunc)
        {
            // Both values are stored as given; the control is used for hit testing and field
            // lookup, and the function localizes the submenu caption.
            _pivotGridControl = pivotGridControl;
            _localizeFunc = localizeFunc;
        }

        public void OnPivotGridControlPopupMenuShowing(IEnumerable<DimensionSetting> dimensions,
            PopupMenuShowingEventArgs e, Action<string> onViewDetailsMenuClick)
        {
            // An integer Tag on any item routes the menu to restyling and ends handling, so such a
            // menu never gets View Details, even when opened over a cell.
            var menuItems = e.Menu.Items
                .Cast<DXMenuItem>()
                .Where(item => item.Tag != null && int.TryParse(item.Tag.ToString(), out _))
                .ToList();

            if (menuItems.Count != 0)
            {
                HideMenuItemForNonCellMenu(menuItems);
                return;
            }

            if (IsCellPopupMenu(e))
            {
                CreateCellPopupMenu(dimensions, e, onViewDetailsMenuClick);
            }
        }

        private bool IsCellPopupMenu(PopupMenuShowingEventArgs e)
        {
            // Only a hit on a data value counts; headers and empty space get no added menu.
            return _pivotGridControl.CalcHitInfo(e.Point).HitTest == PivotGridHitTest.Value;
        }

        private void CreateCellPopupMenu(IEnumerable<DimensionSetting> dimensions, PopupMenuShowingEventArgs eventArgs,
            Action<string> onViewDetailsMenuClick)
        {
            // ToDictionary throws if two dimensions share a Name, and the lookup below throws if a
            // visible row field has no dimension under its SQL field name.
            var dimen = dimensions.ToDictionary(x => x.Name, x => x);

            var fieldInfos = _pivotGridControl.Fields.Cast<PivotGridField>()
                .Where(x => x.Area == PivotArea.RowArea && x.Visible)
                .Where(x => !string.IsNullOrEmpty(dimen[x.GetDimensionSqlFieldName()].BrowseGuid))
                .Select(x => new KeyValuePair<string, string>(x.GetDimensionSqlFieldName(), x.Caption)).ToList();

            // With no eligible row field, the menu is left without the submenu.
            if (!fieldInfos.Any())
            {
                return;
            }

            var main = new DXSubMenuItem(_localizeFunc("View Details"));

            // Runs before main is added, so it wires only the menu's existing first item. When
            // that item is a submenu, each of its nested submenus sets CloseMenuOnClick on its
            // items as it opens.
            FixCloseMenuOnClickBug(eventArgs);
            eventArgs.Menu.Items.Add(main);

            foreach (var info in fieldInfos)
            {
                // Each foreach iteration captures its own info, so every entry reports its own
                // field name.
                var dXMenuItem = new DXMenuItem(info.Value,
                    delegate { onViewDetailsMenuClick(info.Key); });
                main.Items.Add(dXMenuItem);
            }
        }

        /// <summary>
        /// Acts by Tag code. Two codes lose their group separator and get an image from
        /// ImageHelper, one only loses its separator, and one is hidden. All other codes stay as
        /// they are.
        /// </summary>
        private static void HideMenuItemForNonCellMenu(List<DXMenuItem> menuItems)
        {
            foreach (var item in menuItems)
            {
                if (!int.TryParse(item.Tag.ToString(), out var result))
                {
                    continue;
                }

                switch (result)
                {
                    case -1001:
                        item.BeginGroup = false;
                        item.Image = ImageHelper.GetMisPivotFieldListImage();
                        break;
                    case -1002:
                        item.BeginGroup = false;
                        item.Image = ImageHelper.GetMisPivotFilterShowImage();
                        break;
                    case 104:
                        item.BeginGroup = false;
                        break;
                    case -1000:
                        item.Visible = false;
                        break;
                }
            }
        }

        private static void FixCloseMenuOnClickBug(PopupMenuShowingEventArgs e)
        {
            if (e.Menu.Items.Count == 0)
            {
                return;
            }

            if (!(e.Menu.Items[0] is DXSubMenuItem dxmainMenuItem))
            {
                return;
            }

            foreach (var item in dxmainMenuItem.Items.OfType<DXSubMenuItem>())
            {
                // The flag is set each time the submenu opens, so items added to it after this
                // wiring are covered too.
                item.BeforePopup += (o, ea) =>
                {
                    foreach (DXMenuItem innerItem in item.Items)
                    {
                        innerItem.CloseMenuOnClick = true;
                    }
                };
            }
        }
    }
}
