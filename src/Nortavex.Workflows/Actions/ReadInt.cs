/*
 * Waits on a named bookmark and returns the integer resumed into it. Execute registers the
 * bookmark with WorkflowCreator without a start time and creates the runtime bookmark. On resume,
 * the payload becomes Result, the bookmark is removed through the instance's DBScript, and that
 * script is output as Dbs.
 */
using System;
using System.Activities;
using System.Text;

namespace Nortavex.Workflows.Actions
{
    public sealed class ReadInt : NativeActivity<int>
    {
        [RequiredArgument]
        public InArgument<String> BookmarkName { get; set; }

        public OutArgument<object> Dbs { get; set; }

        protected override void Execute(NativeActivityContext context)
        {
            WorkflowCreator.CurrentInstance.CreateBookmark(context, this.BookmarkName.Get(context), null, null, false);
            context.CreateBookmark(this.BookmarkName.Get(context), new BookmarkCallback(OnResumeBookmark));
        }

        protected override bool CanInduceIdle
        {
            get
            {
                return true;
            }
        }

        public void OnResumeBookmark(NativeActivityContext context, Bookmark bookmark, object obj)
        {
            // The payload must be a byte[] of UTF-8 text; the bytes of "42" give 42, while
            // non-numeric text throws FormatException.
            string nr = Encoding.UTF8.GetString((byte[])obj);
            var dbs = WorkflowCreator.CurrentInstance.GetDbsForInstance(context);
            Result.Set(context, Convert.ToInt32(nr));
            WorkflowCreator.CurrentInstance.RemoveBookmark(context, bookmark.Name, dbs);
            Dbs.Set(context, dbs);
        }
    }
}
