/*
 * Waits on a named bookmark and returns the text resumed into it. Execute registers the bookmark
 * with WorkflowCreator without a start time, then creates the runtime bookmark. On resume, the
 * decoded text becomes Result, the bookmark is removed through the instance's DBScript, and that
 * script is output as Dbs.
 */
using System;
using System.Activities;
using System.Text;

namespace Nortavex.Workflows.Actions
{
    public sealed class ReadString : NativeActivity<string>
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
            // The resume payload must be a byte[]; it is decoded as UTF-8, so an empty array gives
            // an empty string.
            var str = Encoding.UTF8.GetString((byte[])obj);
            var dbs = WorkflowCreator.CurrentInstance.GetDbsForInstance(context);
            Result.Set(context, str);
            WorkflowCreator.CurrentInstance.RemoveBookmark(context, bookmark.Name, dbs);
            Dbs.Set(context, dbs);
        }
    }
}
