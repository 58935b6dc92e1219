/*
 * Top-level menu description: the categories and actions of a menu, plus callbacks that load an
 * entry's navigation groups asynchronously and pick the active one among them.
 */
using OblaTec.BW2Browser;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.Controls.Explorer
{
    public class MainMenuInfo : CaptionInfo
    {
        public ICollection<MainMenuCategoryInfo> Categories { get; set; }
        public ICollection<IMainMenuAction> Actions { get; set; }

        public Func<IInteractive, MainMenuEntity, Task<IEnumerable<NavigationGroupInfo>>> GetNavigationGroupsFunc { get; set; }
        public Func<IInteractive, MainMenuEntity, IEnumerable<NavigationGroupInfo>, NavigationGroupInfo> GetActiveNavigationGroupFunc { get; set; }
    }
}
