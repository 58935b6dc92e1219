// Stand-in for DevExpress.Data.SelectionChangingEventArgs (no registry serves DevExpress): a
// selection change about to happen; a handler may cancel it.
using System.ComponentModel;

namespace DevExpress.Data
{
    public class SelectionChangingEventArgs : SelectionChangedEventArgs
    {
        public SelectionChangingEventArgs(CollectionChangeAction action)
            : base(action)
        {
        }

        public bool Cancel { get; set; }
    }

    public delegate void SelectionChangingEventHandler(object sender, SelectionChangingEventArgs e);
}
