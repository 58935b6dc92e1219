/*
 * Menu category data carrying the navigation groups shown beneath it.
 */
using System.Collections.Generic;
using Nortavex.Controls.Explorer;

namespace Nortavex.Controls.Explorer
{
    public class MainMenuCategoryInfo : MainMenuEntity
    {
        public ICollection<NavigationGroupInfo> Groups { get; set; }
    }
}
