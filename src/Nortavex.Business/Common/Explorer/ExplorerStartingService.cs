/*
 * Runs once at explorer start to check the user's default email account for auto-reply. If an
 * account exists and its auto-reply flag is set, the user is asked whether to turn it off. Any
 * answer other than No opens the account item, clears the flag and saves it. Every other path
 * returns without doing anything.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using YesNoResult = OblaTec.BW2Browser.YesNoResult;

namespace Nortavex.Business.Common.Explorer
{
    internal class ExplorerStartingService : IExplorerStartingService
    {
        private readonly Portal portal;

        public ExplorerStartingService(Portal portal)
        {
            this.portal = portal;
        }

        public async Task OnStarted(IInteractive interactive, IExplorerRepository repository)
        {
            long? emailAccountId = await repository.GetUserDefaultEmailAccountId();
            if (!emailAccountId.HasValue)
            {
                return;
            }

            var table = await portal.GetTableAsync($@"SELECT TOP 1 EmailAccount_AutoReply
FROM terpEmailAccounts
WHERE EmailAccount_ID = {emailAccountId.Value}");
            if (table.RowCount == 0)
            {
                return;
            }

            bool enabled = table.GetValueAsBoolean(0, "EmailAccount_AutoReply");
            if (!enabled)
            {
                return;
            }

            AskInformationInfo<YesNoResult> info = new AskInformationInfo<YesNoResult>
            {
                Title = "EmailAutoReply",
                Message = "QuestionDisableEmailAutoReply"
            };

            YesNoResult result = interactive.Ask(info);
            // Only an explicit No keeps auto-reply on; any other answer disables it.
            if (result != YesNoResult.No)
            {
                BusinessItem item = null;
                try
                {
                    item = portal.OpenItem(emailAccountId.Value, Business.Constants.Activities.Objects.EmailAccount.Id,
                        BusinessItem.OpenStyle.Normal);
                    item.Properties["EmailAccount_AutoReply"].Value = false;

                    // If the save throws, the finally block closes the item so it is not left
                    // open.
                    item.SaveAndClose();
                }
                finally
                {
                    if (item != null && !item.IsClosed)
                    {
                        item.Close();
                    }
                }
            }
        }
    }
}
