/*
 * Declares a disposable tracker of business item counts, keyed by an object or by tag folder ids.
 * It raises events when explorer view or tag folder counts change and applies a count limit when
 * tag folders are added.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Common
{
    public interface IBusinessItemCountManager : IDisposable
    {
        event EventHandler<CountChangedEventArgs> OnExplorerViewCountChanged;
        event EventHandler<CountChangedEventArgs> OnTagFolderCountChanged;

        void Init();
        void Add(object key, BusinessItemCountInfo info);
        void AddTagFolders(IEnumerable<long> keys, BusinessItemCountInfo info, int tagFoldersCountLimit);
        void Remove(object key);
        void ClearTagFolderCount();
    }
}
