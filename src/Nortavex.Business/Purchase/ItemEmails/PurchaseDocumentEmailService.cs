/*
 * Builds emails for purchase documents. It decides whether a document applies by group membership
 * and picks the attachment request template. It fills template replacements from the document, its
 * company, its site and the current employee. It creates the email with an optional team sender
 * and the document's project. Reports are attached by saving the email and its attachments in one
 * transactional script, then reopening the email for write; the subject comes from a registry
 * template that is resolved against the document when it holds placeholders.
 */
using Nortavex.Controls;
using System;
using System.Globalization;
using System.Threading.Tasks;
using Nortavex.Business.CRM.Activity;
using Nortavex.Business.CRM.Documents;
using static Nortavex.Business.Constants.Accounts;
using static Nortavex.Business.Constants.Organization;
using static Nortavex.Business.Constants.Purchase;
using Nortavex.Business.Common;
using Nortavex.Business.Common.ItemEmails;
using Nortavex.Business.Common.HtmlTemplates;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BusinessSuite.Purchase.Documents;
using Nortavex.ObjectModel;
using static Nortavex.Business.Constants.Purchase.Registry;

namespace Nortavex.Business.Purchase.ItemEmails
{
    public class PurchaseDocumentEmailService : BusinessItemEmailService<DocumentBase>
    {
        public PurchaseDocumentEmailService(Portal portal, IDocumentService documentService, IEmailAddressService emailAddressService, IBusinessItemTextService businessItemTextService, ISalutationService salutationService)
        : base(portal, documentService, emailAddressService, businessItemTextService, salutationService)
        {
            // Order is 20 here, while the order and request-for-quotation subclasses set 10.
            Order = 20;
        }

        /// <summary>
        /// A new text block service is created on every access of this property.
        /// </summary>
        protected override IEmailTextBlockService EmailTextBlockService => new SalesPurchase.ItemEmails.DocumentEmailTextBlockService(portal);

        /// <summary>
        /// Virtual so a subclass can supply a different creator; AttachReports disposes whatever
        /// instance is returned.
        /// </summary>
        protected virtual PurchaseDocumentEmailAttachmentCreator CreateAttachmentCreator()
        {
            return new PurchaseDocumentEmailAttachmentCreator(portal, documentService, businessItemTextService);
        }
        public override bool IsApplicable(ItemUniqueId itemUniqueId)
        {
            // Any object in the purchase document group matches, so orders and requests for
            // quotation match here as well as in their own services.
            return Constants.Purchase.Groups.Documents.IsMember(itemUniqueId.Boid);
        }

        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            /// We could always deliver via email attachment
            if (messageType == BusinessItemEmailType.WebLink)
            {
                // Web links throw, so callers must request attachment delivery for purchase
                // documents.
                throw new NotImplementedException("Purchase documents do not support web links");
            }
            return "PurchaseDocumentAttachment";
        }
        protected override Replacements GetReplacements(DocumentBase item, ItemUniqueId recipientUniqueId, int languageNumber, CultureInfo cultureInfo)
        {
            var replacements = base.GetReplacements(item, recipientUniqueId, languageNumber, cultureInfo);

            replacements.Add("Currency", portal.Cache.GetItemTextShort(item.CurrencyId));
            replacements.Add("PurchaseDocument_Subject", item.Properties["PurchaseDocument_Subject"].ValueAsString);
            replacements.Add("PurchaseDocument_Remarks",
                FormattedTextConverter.ConvertToPlainText(item.Properties["PurchaseDocument_Remarks"].ValueAsString));
            replacements.Add("PurchaseDocument_Number", item.Properties["PurchaseDocument_Number"].ValueAsString);

            replacements.AddDateDayOfMonthYear("PurchaseDocument_Date", item.DocumentDate);
            replacements.AddAmount("PurchaseDocument_AmountTotal",
                item.Properties["PurchaseDocument_AmountTotal"].ValueAsDecimal);

            // Company, company site and the current user each add every cached property configured
            // for their object type, read from the cache for that item.
            AddCachedProperties(new ItemUniqueId(item.CompanyId, Constants.Organization.Objects.Company.Id), replacements);
            AddCachedProperties(new ItemUniqueId(item.CompanySiteId, Constants.Organization.Objects.CompanySite.Id), replacements);
            AddCachedProperties(new ItemUniqueId(portal.User.ID, Constants.Organization.Objects.Employee.Id), replacements);

            return replacements;
        }
        protected void AddCachedProperties(ItemUniqueId itemUniqueId, Replacements replacements)
        {
            // CachedProperties is a semicolon-separated list of field names. For example, "A;B"
            // adds two keys, A and B. A null list becomes an empty array, so nothing is added.
            var cachedProperties = portal.ConfigurationInfo.BusinessObjectInfos[itemUniqueId.Boid].CachedProperties?.Split(';') ?? Array.Empty<string>();
            foreach (var fieldName in cachedProperties)
            {
                // The interpolated format string wraps the field name in bracket-brace markers:
                // for field X it is [{X}], and the cache returns that field's text for the item.
                replacements.Add(fieldName, portal.Cache.GetItemText(itemUniqueId.Id, $"[{{{fieldName}}}]"));
            }
        }

        protected override async Task<Email> CreateEmail(DocumentBase item)
        {
            var email = await base.CreateEmail(item);
            var senderTeamTuple = await new SalesPurchase.ItemEmails.EmailSenderTeam(portal).GetSenderTeamEmail(item);
            // The team sender is applied only when both a team id and an address came back;
            // otherwise these two properties are not touched.
            if (senderTeamTuple.teamId != 0 && senderTeamTuple.from != null)
            {
                email.Properties["Activity_AssignedTo_Team_ID"].Value = senderTeamTuple.teamId;
                email.Properties["Activity_From"].Value = senderTeamTuple.from;
            }

            // The project id is copied in every case, including 0.
            email.Properties["Activity_Project_ID"].Value = item.ProjectId;

            return email;
        }

        protected override async Task<EmailRecipient> GetRecipient(DocumentBase item)
        {
            var defaultEmailRecipient = await item.GetDefaultEmailRecipient();
            ItemUniqueId recipientUniqueId;
            // A contact takes precedence over the account. With contact id 0 the recipient id
            // becomes the account, but the email address is the default recipient's address either
            // way.
            if (defaultEmailRecipient.AccountContactId != 0)
            {
                recipientUniqueId = new ItemUniqueId(defaultEmailRecipient.AccountContactId, Constants.Accounts.Objects.Contact.Id);
            }
            else
            {
                recipientUniqueId = new ItemUniqueId(defaultEmailRecipient.AccountId, Constants.Accounts.Objects.Account.Id);
            }
            return new EmailRecipient(recipientUniqueId, defaultEmailRecipient.EmailAddress);
        }

        protected override Email AttachReports(DocumentBase item, Email email, BusinessItemEmailType emailType)
        {
            // Web link emails get no attachments and are returned unchanged.
            if (emailType == BusinessItemEmailType.WebLink)
            {
                return email;
            }

            // The email is saved and closed into the script before the attachments are added to
            // the same script, so all of these writes run together on Execute.
            using (var script = portal.CreateTransactionalDBScript())
            {
                email.SaveAndCloseToDBScript(script);

                using (var attachmentCreator = CreateAttachmentCreator())
                {
                    attachmentCreator.AttachReports(script, item, email);
                }

                script.Execute();
            }

            // The email was closed while saving, so it is reopened for write; callers must use
            // this returned instance rather than the one passed in.
            return portal.OpenTypedItem<Email>(email.UniqueId, BusinessItem.OpenStyle.OpenForWrite);
        }

        protected override string GetMessageSubject(DocumentBase item)
        {
            var messageSubject = PurchaseDocumentEmailSubjectTemplateString.Value;
            // An empty registry template falls back to the base subject.
            if (string.IsNullOrEmpty(messageSubject))
            {
                return base.GetMessageSubject(item);
            }

            // A template containing [{ is treated as holding field placeholders and is resolved
            // through the document's ReplaceSQL; any other template is used verbatim.
            if (string.IsNullOrEmpty(messageSubject) == false && messageSubject.IndexOf("[{", StringComparison.InvariantCultureIgnoreCase) > -1)
            {
                return item.ReplaceSQL(messageSubject);
            }

            return messageSubject;
        }

        protected override string GetEmbeddedTemplatesNamespace()
        {
            // Uses typeof of this class rather than the runtime type, so subclasses resolve to the
            // same Nortavex.Business.Purchase.ItemEmails.Templates namespace.
            return $"{typeof(PurchaseDocumentEmailService).Namespace}.Templates";
        }
    }
}
