/*
 * Removes each bookmark named in a comma- or semicolon-separated filter through WorkflowCreator,
 * using the DBScript from the DBS argument; a null or empty filter removes nothing.
 */
using System;
using System.Activities;

namespace Nortavex.Workflows.Actions
{
    public sealed class ClearBookmarksByName : NativeActivity
    {
        public InArgument<object> DBS { get; set; }
        public InArgument<string> Filter { get; set; }

        protected override void Execute(NativeActivityContext context)
        {
            var dbs = (OblaTec.BW2Browser.Database.DBScript)DBS.Get(context);
            var filter = Filter.Get(context);
            if (!String.IsNullOrEmpty(filter))
            {
                // "A;B,,C" yields A, B and C; spaces are kept, so "A, B" yields "A" and " B".
                var bookmarkList = filter.Split(new char[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var book in bookmarkList)
                {
                    WorkflowCreator.CurrentInstance.RemoveBookmark(context, book, dbs);
                }
            }
        }
    }
}
