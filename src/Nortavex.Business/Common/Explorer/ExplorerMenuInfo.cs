/*
 * Container pairing the menu groups with their leaf items for one menu load.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Common.Explorer
{
    internal class ExplorerMenuInfo
    {
        public ICollection<ExplorerMenuGroupInfo> Groups { get; set; }

        public ICollection<ExplorerMenuItemInfo> Items { get; set; }
    }
}
