/*
 * Pauses a workflow on the CampaignBookmark bookmark and returns the value it is resumed with as a
 * string. SetCampaignWorkflowBookmark supplies that value under the same name.
 */
using System.Text;
using System.Activities;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Workflows.Business.Projects
{
    public sealed class ReadCampaignBookmark : NativeActivity<string>
    {
        protected override void Execute(NativeActivityContext context)
        {
            WorkflowCreator.CurrentInstance.CreateBookmark(context, "CampaignBookmark", null, null, false);
            context.CreateBookmark("CampaignBookmark", new BookmarkCallback(this.OnResumeBookmark));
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
            // The payload must be a byte array. It is decoded as UTF-8, and the bookmark is then
            // removed.
            string data = System.Text.Encoding.UTF8.GetString((byte[])obj);
            this.Result.Set(context, data);
            WorkflowCreator.CurrentInstance.RemoveBookmark(context, "CampaignBookmark", null);
        }
    }
}
