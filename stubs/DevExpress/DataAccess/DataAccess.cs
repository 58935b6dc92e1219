// Stand-in for DevExpress.DataAccess (no registry serves DevExpress): how a dashboard viewer
// loads object data sources and the event data of a collection change.
using System;
using System.Collections.Generic;

namespace DevExpress.DataAccess
{
    public enum DocumentLoadingBehavior
    {
        Prompt,
        LoadAsIs,
    }

    public class NotifyingCollectionChangedEventArgs<T> : EventArgs
    {
        public NotifyingCollectionChangedEventArgs(IEnumerable<T> addedItems, IEnumerable<T> removedItems)
        {
            AddedItems = addedItems;
            RemovedItems = removedItems;
        }

        public IEnumerable<T> AddedItems { get; }

        public IEnumerable<T> RemovedItems { get; }
    }
}

namespace DevExpress.DataAccess.Native
{
    /// <summary>The data source options of a dashboard viewer.</summary>
    public class DataSourceOptionsContainer
    {
        public DocumentLoadingBehavior ObjectDataSourceLoadingBehavior { get; set; } = DocumentLoadingBehavior.Prompt;
    }
}
