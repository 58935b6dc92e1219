/*
 * Turns a message into an outgoing email from the given account addressed only to one copy
 * recipient, with status to be sent. After base processing, the sender becomes the account address
 * and the recipient becomes the copy address. Privacy follows the message sensitivity and the
 * account's private id.
 */
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Connector.Portal.Settings;
using Nortavex.Connectivity.Mime.Mail;

namespace Nortavex.Connector.Portal.EmailBuilders
{
    public class SendToCopyRecipientEmailBuilder : CreateEmailBuilder
    {
        readonly string copyRecipientEmail;
        readonly EmailAccount emailAccount;

        public SendToCopyRecipientEmailBuilder(string copyRecipientEmail, EmailAccount emailAccount)
             : base(emailAccount.ItemId)
        {
            this.copyRecipientEmail = copyRecipientEmail;
            this.emailAccount = emailAccount;
        }

        protected override long GetSecurityToAssign(bool isAssignedToTeam)
        {
            return EmailBuilderHelper.GetActivityPrivateDimensionId(Message.Sensitivity, isAssignedToTeam, emailAccount.EmailPrivateId);
        }

        public override void BeforeSaveBusinessItem(Business.CRM.Activity.Email businessItem)
        {
            base.BeforeSaveBusinessItem(businessItem);

            // Original Cc and Bcc are cleared with null, so only the copy recipient receives it.
            businessItem.Properties["Activity_From"].TruncateAndAssign(emailAccount.Email, "...");
            businessItem.Properties["Activity_To"].TruncateAndAssign(copyRecipientEmail, "...");
            businessItem.Properties["Runtime_Cc"].TruncateAndAssign(null, "...");
            businessItem.Properties["Runtime_Bcc"].TruncateAndAssign(null, "...");

            // Outbox icon and to-be-sent status, while still recording the account as receiver.
            businessItem.Properties["Activity_Icon_Dimension_ID"].ManagedValue = Business.Constants.Activities.Dimensions.EmailIconOutbox.Id;
            businessItem.Properties["Activity_Status_Dimension_ID"].ManagedValue = Business.Constants.Activities.Dimensions.EmailStatusToBeSent.Id;
            businessItem.Properties["Activity_ReceivedBy_EmailAccount_ID"].ManagedValue = emailAccount.Id;
        }
    }
}
