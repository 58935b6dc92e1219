/*
 * One service-order row in the grid; each property name matches the FieldName of a column that
 * GridViewInit adds.
 */
using System;

namespace Nortavex.Controls.Explorer.DesktopItemViews.ServiceManagement
{
    public class MyServiceOrdersItemInfo : DesktopBaseItemInfo
    {
        public DateTime Date { get; set; }

        public long ServiceOrderNumber { get; set; }

        public string Address { get; set; }

        public string Contact { get; set; }

        public string Subject { get; set; }
    }
}
