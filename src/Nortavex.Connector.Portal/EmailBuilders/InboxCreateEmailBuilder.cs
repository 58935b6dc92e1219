/*
 * Builds an incoming email activity from a received message, creating a spam email item instead
 * when the message is marked as spam. CreateBusinessItem stamps inbox icon, status and the
 * receiving account; BeforeSaveBusinessItem sets the start date and links relations;
 * AfterSaveAttachments may create an auto-reply. The spam and copy flags, fixed at construction,
 * suppress later steps: spam skips relations and auto-reply, while copy skips only the auto-reply.
 */
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Business.EmailAccountInfos;
using Nortavex.Connector.Portal.Helpers;
using Nortavex.Connector.Portal.Settings;
using Nortavex.Connectivity.Mime.Mail;
using Nortavex.Diagnostics.Extensions;

namespace Nortavex.Connector.Portal.EmailBuilders
{
    /// <summary>
    /// Класс, реализующий создание входящего сообщения
    /// </summary>
    public class InboxCreateEmailBuilder : CreateEmailBuilder
    {
        readonly IEmailRelationService emailRelationService;
        /// <summary>
        /// Selects the spam item type and skips relation linking and auto-reply.
        /// </summary>
        readonly bool isSpam;
        /// <summary>
        /// Skips only the auto-reply; everything else runs as for a normal inbox message.
        /// </summary>
        readonly bool isCopy;
        readonly IPortalStorage storage;

        public InboxCreateEmailBuilder(IPortalStorage storage, EmailAccount emailAccount, bool isSpam, bool isCopy)
            : base(emailAccount.ItemId)
        {
            this.isSpam = isSpam;
            this.isCopy = isCopy;
            EmailAccount = emailAccount;
            this.storage = storage;
            this.emailRelationService = ContainerFactory.GetItem<IEmailRelationService>(null);
        }

        /// <summary>
        /// Аккаунт
        /// </summary>
        protected EmailAccount EmailAccount { get; private set; }

        /// <summary>
        /// Признак необходимости автоответа. Если не задан, необходимость автоответа проверяется
        /// </summary>
        public bool? IsAutoReplyRequired { get; set; }

        public override void AfterSaveAttachments(Business.CRM.Activity.Email businessItem)
        {
            base.AfterSaveAttachments(businessItem);

            // Spam and copied messages never trigger an auto-reply.
            if (isSpam || isCopy)
                return;

            // Explicit flag wins: true creates the reply for this account directly, false creates
            // none, and null delegates the decision to the helper's check.
            if (IsAutoReplyRequired != null)
            {
                if (IsAutoReplyRequired.Value)
                {
                    EmailAutoreplyHelper.TryCreateAutoReplyMail(storage, businessItem, EmailAccount.Id);
                }
            }
            else
            {
                EmailAutoreplyHelper.TryCheckAndCreateAutoReplyMail(storage, businessItem);
            }
        }

        /// <summary>
        /// Fallback chain where default(DateTime) means unset: DateReceived, then the header Date,
        /// then local now. Example: DateReceived unset and Date 10:00 gives 10:00.
        /// </summary>
        private System.DateTime GetDateStart()
        {
            if (Message.DateReceived != default(System.DateTime))
                return Message.DateReceived;
            if (Message.Date != default(System.DateTime))
                return Message.Date;
            return System.DateTime.Now;
        }

        public override void BeforeSaveBusinessItem(Business.CRM.Activity.Email businessItem)
        {
            base.BeforeSaveBusinessItem(businessItem);

            // Set before the spam check, so spam emails also get a start date.
            businessItem.Properties["Activity_DateStart"].ManagedValue = GetDateStart();

            if (isSpam)
                return;

            // A relation failure is only logged as a warning, so the email is still saved.
            try
            {
                emailRelationService.SetEmailRelations(businessItem, Message.From?.Email);
            }
            catch (System.Exception ex)
            {
                Trace.Warning1("Failed to set email project relations: {0}", ex);
            }
        }

        /// <summary>
        /// Privacy comes from message sensitivity, team assignment and the account's private id.
        /// </summary>
        protected override long GetSecurityToAssign(bool isAssignedToTeam)
        {
            return EmailBuilderHelper.GetActivityPrivateDimensionId(Message.Sensitivity, isAssignedToTeam, EmailAccount.EmailPrivateId);
        }

        public override Business.CRM.Activity.Email CreateBusinessItem()
        {
            Business.CRM.Activity.Email email;
            if (isSpam)
            {
                // The spam branch builds the spam email item itself with the account provider
                // suppressed, then assigns it.
                var context = new ConstructionContext();
                context.SetValue("SuppressEmailAccountProvider", true);
                email = (Business.CRM.Activity.Email)Portal.Application.StartItem.CreateItem(Business.Constants.Activities.Objects.SpamEmail.Guid, context, false);
                Assign(email);
            }
            else
            {
                email = base.CreateBusinessItem();
            }

            // Applied to both branches, so spam items also get the inbox icon and status.
            email.Properties["Activity_Icon_Dimension_ID"].ManagedValue = Business.Constants.Activities.Dimensions.EmailIconInbox.Id;
            email.Properties["Activity_Status_Dimension_ID"].ManagedValue = Business.Constants.Activities.Dimensions.EmailStatusInbox.Id;
            email.Properties["Activity_ReceivedBy_EmailAccount_ID"].ManagedValue = EmailAccount.Id;

            return email;
        }
    }
}
