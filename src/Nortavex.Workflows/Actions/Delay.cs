/*
 * Timed wait: Execute registers the bookmark with WorkflowCreator together with a start time, then
 * creates a runtime bookmark of the same name so the instance idles until resumed. On resume, the
 * instance's DBScript is fetched, published through the DBScript output and used to remove the
 * bookmark.
 */
using System;
using System.Activities;

namespace Nortavex.Workflows.Actions
{
    public sealed class Delay : NativeActivity
    {
        [RequiredArgument]
        public InArgument<String> BookmarkName { get; set; }

        [RequiredArgument]
        public InArgument<TimeSpan> Duration { get; set; }

        public OutArgument<object> DBScript { get; set; }

        protected override void Execute(NativeActivityContext context)
        {

            // Local time plus Duration, e.g. 14:00:00 plus 00:30:00 is passed as a string ending
            // in "14:30:00" on the 24-hour clock.
            DateTime startTime =DateTime.Now.Add(this.Duration.Get(context));
            WorkflowCreator.CurrentInstance.CreateBookmark(context, this.BookmarkName.Get(context), null, startTime.ToString("yyyy-MM-dd HH:mm:ss"), true);
            context.CreateBookmark(this.BookmarkName.Get(context), new BookmarkCallback(OnResumeBookmark));
        }

        /// <summary>
        /// Must be true because Execute creates a bookmark; the workflow runtime rejects bookmark
        /// creation otherwise.
        /// </summary>
        protected override bool CanInduceIdle
        {
            get
            {
                return true;
            }
        }

        public void OnResumeBookmark(NativeActivityContext context, Bookmark bookmark, object obj)
        {
            var dbs = WorkflowCreator.CurrentInstance.GetDbsForInstance(context);
            this.DBScript.Set(context, dbs);
            WorkflowCreator.CurrentInstance.RemoveBookmark(context, bookmark.Name, dbs);
        }
    }
}
