// Stand-in for DevExpress.Data.SelectionChangedEventArgs (no registry serves DevExpress): how
// the selection changed (Refresh: several rows).
using System;
using System.ComponentModel;

namespace DevExpress.Data
{
    public class SelectionChangedEventArgs : EventArgs
    {
        public SelectionChangedEventArgs(CollectionChangeAction action)
        {
            Action = action;
        }

        public CollectionChangeAction Action { get; }
    }

    public delegate void SelectionChangedEventHandler(object sender, SelectionChangedEventArgs e);
}
