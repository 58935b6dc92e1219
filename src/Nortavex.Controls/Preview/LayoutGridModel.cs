/*
 * Base model whose Items collection feeds the rows of a layout-grid view.
 */
using System.Collections.Generic;

namespace Nortavex.Controls.Preview
{
    public abstract class LayoutGridModel<TItem> where TItem : class
    {
        public ICollection<TItem> Items { get; set; }
    }
}
