using System.Globalization;
using System.Threading.Tasks;
using Nortavex.Business.Common.HtmlTemplates;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.EmailAccountInfos;
using Nortavex.ObjectModel;
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Business.Common.ItemEmails
{
    /// <summary>
    /// Builds the e-mail of one business item: a new HTML e-mail from the current user to the
    /// item's recipient, its subject, the body from the HTML template of the e-mail type (custom
    /// file under <see cref="CustomTemplatesDirectory"/> or the embedded one) with the item's text
    /// blocks, and the reports as attachments; then saves, opens or sends it as
    /// <see cref="CreateMode"/> says.
    /// </summary>
    public abstract class BusinessItemEmailService<T> : IBusinessItemEmailService where T : BusinessItem
    {
        protected const string CustomTemplatesDirectory = "CustomItemEmails";

        protected readonly Portal portal;
        protected readonly IDocumentService documentService;
        protected readonly IEmailAddressService emailAddressService;
        protected readonly IBusinessItemTextService businessItemTextService;
        protected readonly ISalutationService salutationService;

        protected BusinessItemEmailService(Portal portal, IDocumentService documentService, IEmailAddressService emailAddressService,
            IBusinessItemTextService businessItemTextService, ISalutationService salutationService)
        {
            this.portal = portal;
            this.documentService = documentService;
            this.emailAddressService = emailAddressService;
            this.businessItemTextService = businessItemTextService;
            this.salutationService = salutationService;
            Order = BusinessItemEmailServiceOrder.OrderAnyItem;
        }

        public int Order { get; protected set; }

        public BusinessItemEmailCreateMode CreateMode { get; set; }

        public abstract bool IsApplicable(ItemUniqueId itemUniqueId);

        /// <summary>
        /// Fills the text blocks of the body; null inserts none.
        /// </summary>
        protected virtual IEmailTextBlockService EmailTextBlockService => null;

        protected abstract string GetRequestTemplateName(BusinessItemEmailType messageType);

        protected abstract Task<EmailRecipient> GetRecipient(T item);

        protected virtual string GetEmbeddedTemplatesNamespace()
        {
            return GetType().Namespace + ".Templates";
        }

        public async Task<ItemUniqueId> CreateEmailAccordingToMode(BusinessItemEmailCommand command)
        {
            var email = (Email)await CreateEmail(command);
            switch (CreateMode)
            {
                case BusinessItemEmailCreateMode.OpenForEdit:
                    email.Show();
                    break;
                case BusinessItemEmailCreateMode.SendImmediately:
                    // SendEmail checks the addresses and subject first and leaves an invalid
                    // e-mail unsent.
                    email.SendEmail();
                    break;
                default:
                    email.SaveAndClose();
                    break;
            }

            return email.UniqueId;
        }

        public async Task<BusinessItem> CreateEmail(BusinessItemEmailCommand command)
        {
            var item = portal.OpenTypedItem<T>(command.UniqueId, BusinessItem.OpenStyle.OpenReadOnly);
            try
            {
                var email = await CreateEmail(item);
                var recipient = await GetRecipient(item);
                SetRecipient(email, recipient);

                var languageNumber = GetLanguageNumber(recipient);
                var replacements = GetReplacements(item, recipient.RelatedItemUniqueId, languageNumber, portal.GetLanguageCulture(languageNumber));
                var body = new HtmlTemplateService(portal, CustomTemplatesDirectory, GetEmbeddedTemplatesNamespace())
                    .GetTemplate(GetRequestTemplateName(command.EmailType), languageNumber, replacements);
                var textBlockService = EmailTextBlockService;
                if (textBlockService != null)
                {
                    body = textBlockService.InsertTextBlocks(body, item, languageNumber);
                }

                email.Properties["Activity_Subject"].Value = GetMessageSubject(item);
                // The signature of the sender's account first, then the body after its salutation.
                email.ResetSignature();
                email.TryAddHtmlToRemarks(body);

                return AttachReports(item, email, command.EmailType);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(item);
            }
        }

        /// <summary>
        /// A new HTML e-mail (status draft) assigned to the current user, created by the item. When
        /// the e-mail account gives no sender, the user's own address is taken.
        /// </summary>
        protected virtual Task<Email> CreateEmail(T item)
        {
            var context = new ConstructionContext();
            context.SetValue(EmailBase.ConstructorContextKeyEmailFormat, EmailFormat.Html);
            var email = (Email)item.CreateItem(Constants.Activities.Objects.Email.Guid, context);
            email.Properties["Activity_AssignedTo_Personnel_ID"].Value = portal.User.ID;
            email.Properties["Activity_Status_Dimension_ID"].Value = Constants.Activities.Dimensions.EmailStatusDraft.Id;
            if (email.Properties["Activity_From"].IsEmpty)
            {
                var from = emailAddressService.GetItemEmailAddress(portal.User.ID);
                if (!string.IsNullOrEmpty(from))
                {
                    email.Properties["Activity_From"].Value = from;
                }
            }

            return Task.FromResult(email);
        }

        private static void SetRecipient(Email email, EmailRecipient recipient)
        {
            var related = recipient.RelatedItemUniqueId;
            if (!related.IsEmpty)
            {
                if (related.Boid == Constants.Accounts.Objects.Contact.Id)
                {
                    email.Properties["Activity_AccountContact_ID"].Value = related.Id;
                }
                else if (related.Boid == Constants.Accounts.Objects.Account.Id)
                {
                    email.Properties["Activity_Account_ID"].Value = related.Id;
                }
            }

            email.Properties["Activity_To"].Value = recipient.Email;
        }

        /// <summary>
        /// The recipient's language, or the user's when the recipient is no item or has none.
        /// </summary>
        protected virtual int GetLanguageNumber(EmailRecipient recipient)
        {
            var languageNumber = recipient.RelatedItemUniqueId.IsEmpty
                ? 0
                : ContainerFactory.GetItem<ILanguageService>().GetItemLanguageNumber(recipient.RelatedItemUniqueId);
            return languageNumber != 0 ? languageNumber : portal.User.CurrentLanguageNumber;
        }

        /// <summary>
        /// Salutation of the recipient and the sending employee's name and address.
        /// </summary>
        protected virtual Replacements GetReplacements(T item, ItemUniqueId recipientUniqueId, int languageNumber, CultureInfo cultureInfo)
        {
            var replacements = new Replacements(cultureInfo);
            replacements.Add("Salutation", recipientUniqueId.IsEmpty
                ? string.Empty
                : salutationService.TryGetSalutation(recipientUniqueId, SalutationType.Email, false, languageNumber));
            replacements.Add("Employee", businessItemTextService.GetText(portal.User.ID, ItemCacheFormat.Medium, languageNumber));
            replacements.Add("EmployeeEmail", emailAddressService.GetItemEmailAddress(portal.User.ID));
            return replacements;
        }

        /// <summary>
        /// The item's long text (object and number), e.g. "Invoice 1001 Example Ltd".
        /// </summary>
        protected virtual string GetMessageSubject(T item)
        {
            return businessItemTextService.GetText(item.ID, ItemCacheFormat.Long);
        }

        /// <summary>
        /// Nothing to attach by default.
        /// </summary>
        protected virtual Email AttachReports(T item, Email email, BusinessItemEmailType emailType)
        {
            return email;
        }
    }
}
