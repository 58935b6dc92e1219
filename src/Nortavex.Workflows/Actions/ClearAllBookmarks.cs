/*
 * Workflow activity that casts its DBS argument to a DBScript and passes it with the context to
 * WorkflowCreator.ClearAllBookmarks; a value of any other type fails the cast.
 */
using System.Activities;

namespace Nortavex.Workflows.Actions
{
    public sealed class ClearAllBookmarks : NativeActivity
    {
        public InArgument<object> DBS { get; set; }

        protected override void Execute(NativeActivityContext context)
        {
            var dbs = (OblaTec.BW2Browser.Database.DBScript)DBS.Get(context);
            WorkflowCreator.CurrentInstance.ClearAllBookmarks(context, dbs);
        }
    }
}
