/*
 * Pauses a workflow until a service request status arrives, then outputs the case id, the status
 * guid and a DBScript. Execute registers a bookmark named by DisplayName both with WorkflowCreator
 * and with the workflow runtime. The resume payload must be a dictionary holding CaseId, the
 * status bytes under the bookmark name, and optionally a DBScript.
 */
using System.Collections.Generic;
using System.Text;
using System.Activities;
using System.ComponentModel;
using System.Activities.Presentation.PropertyEditing;

using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.Cases;

namespace Nortavex.Workflows.Business.CustomerService
{
    public sealed class ReadServiceRequestStatus : NativeActivity
    {
        #region Properties
        [RequiredArgument]
        public InArgument<long> CurrentStatusId { get; set; }

        [RequiredArgument]
        public InOutArgument<long> CaseId { get; set; }

        [RequiredArgument]
        public OutArgument<string> StatusGuid { get; set; }
        public OutArgument<object> DBScript { get; set; }

        #endregion

        #region Methods
        protected override void Execute(NativeActivityContext context)
        {
            WorkflowCreator.CurrentInstance.CreateBookmark(context, DisplayName, 0.ToString(), null);
            context.CreateBookmark(DisplayName, new BookmarkCallback(this.OnResumeBookmark));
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
            Dictionary<string, object> data = (Dictionary<string, object>)obj;
            CaseId.Set(context, data["CaseId"]);
            // The status guid arrives as UTF-8 bytes keyed by the bookmark name, which is
            // DisplayName.
            StatusGuid.Set(context, Encoding.UTF8.GetString((byte[])data[bookmark.Name]));

            OblaTec.BW2Browser.Database.DBScript dbs;

            if (data.ContainsKey("DBScript"))
            {
                dbs = (OblaTec.BW2Browser.Database.DBScript)data["DBScript"];
            }
            else
            {
                // When no script is supplied, the instance's own script from WorkflowCreator is
                // used, and the bookmark removal is queued on it.
                dbs = WorkflowCreator.CurrentInstance.GetDbsForInstance(context);
            }

            DBScript.Set(context, dbs);

            WorkflowCreator.CurrentInstance.RemoveBookmark(context, bookmark.Name, dbs);
        }
        #endregion
    }
}
