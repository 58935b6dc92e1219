/*
 * Defines event arguments that carry a workflow instance id and the bookmarks that instance is
 * waiting on, so that a handler can either pick one bookmark or set Cancel. It also defines the
 * plain bookmark record itself. SelectBookmark accepts only a bookmark already held in the list.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Workflows
{
    public class RequestBoormarkEventArgs:EventArgs
    {
        private List<BookmarkInfo> m_Bookmarks;
        private BookmarkInfo m_SelectedBookmark;

        /// <summary>
        /// An id of 0 or a null list is rejected. The list reference is kept as passed, so the
        /// caller and the handler share the same list.
        /// </summary>
        public RequestBoormarkEventArgs(long instanceId, List<BookmarkInfo> bookmarks)
        {
            if (instanceId == 0)
            {
                throw new ArgumentException("Bookmark request needs a valid workflow instance id");
            }
            if (bookmarks == null)
            {
                throw new ArgumentException("Bookmark request needs a not null list of bookmarks");
            }

            InstanceId = instanceId;
            m_Bookmarks = bookmarks;
        }

        public long InstanceId { get; private set; }
        public bool Cancel { get; set; }

        public IEnumerable<BookmarkInfo> Bookmarks
        {
            get { return m_Bookmarks; }
        }
        public BookmarkInfo SelectedBookmark
        {
            get { return m_SelectedBookmark; }
        }

        /// <summary>
        /// BookmarkInfo defines no equality operator, so == compares references. A new BookmarkInfo
        /// with the same Name as a listed one is still rejected. Null passes only if the list
        /// itself holds a null entry.
        /// </summary>
        public void SelectBookmark(BookmarkInfo bookmark)
        {
            if(m_Bookmarks.Any(x=>x == bookmark) == false)
            {
                throw new ArgumentException("Bookmark request allows selection from a set of existing workflow bookmarks");
            }
            m_SelectedBookmark = bookmark;
        }
    }

    public class BookmarkInfo
    {
        public string Name { get; set; }
        public bool IsDelay { get; set; }
        public object Value { get; set; }

        public object AdditionalInfo { get; set; }

        /// <summary>
        /// When isDelay is true, SaveInstanceData parses Value as a "yyyy-MM-dd HH:mm:ss" string
        /// into the activation date, so such a Value must use that format.
        /// </summary>
        public BookmarkInfo(string name, object addInfo = null, object value = null, bool isDelay = false)
        {
            Name = name;
            AdditionalInfo = addInfo;
            Value = value;
            IsDelay = isDelay;
        }
    }
}
