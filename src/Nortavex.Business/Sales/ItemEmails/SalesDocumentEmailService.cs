/*
 * Builds the email for sales documents, dunning notices, contracts and contract versions, filling
 * in the steps the shared BusinessItemEmailService calls. CreateEmail sets the sender team and
 * project, and GetRecipient picks a contact or the account. GetReplacements fills template keys
 * from the document and from cached properties of its company, site and the current user, and
 * GetMessageSubject applies a registry template. For attachment emails, AttachReports saves the
 * email and the report links in one transactional DBScript, then reopens the email; web link
 * emails get no attachment here. Subclasses narrow IsApplicable and reuse these steps.
 */
namespace Nortavex.Business.Sales.ItemEmails
{
    using Nortavex.Business.CRM.Activity;
    using Nortavex.Business.CRM.Documents;
    using Nortavex.Business.Common;
    using Nortavex.Business.Common.HtmlTemplates;
    using Nortavex.Business.Common.ItemEmails;
    using Nortavex.Business.SalesPurchase.ItemEmails;
    using Nortavex.Controls;
    using OblaTec.BusinessSuite.Sales.Documents;
    using OblaTec.BusinessSuite.SalesPurchaseBase.Documents;
    using DocumentBase = OblaTec.BusinessSuite.Sales.Documents.DocumentBase;
    using OblaTec.BW2Browser;
    using Nortavex.ObjectModel;
    using Nortavex.Utils;
    using System;
    using System.Globalization;
    using System.Threading.Tasks;
    using Nortavex.Business;

    public class SalesDocumentEmailService : BusinessItemEmailService<DocumentBase>
    {
        public SalesDocumentEmailService(
            Portal portal,
            IDocumentService documentService,
            IEmailAddressService emailAddressService,
            IBusinessItemTextService businessItemTextService,
            ISalutationService salutationService) : base(portal, documentService, emailAddressService, businessItemTextService, salutationService)
        {
            // 20 here, while the per-type services derived from this class set 10.
            this.Order = 20;
        }

        /// <summary>
        /// A new DocumentEmailTextBlockService is created on each read of this property.
        /// </summary>
        protected override IEmailTextBlockService EmailTextBlockService => new DocumentEmailTextBlockService(this.portal);

        /// <summary>
        /// Called on each attachment run, so every run gets a fresh creator that is disposed
        /// afterwards. Subclasses override it to swap the creator.
        /// </summary>
        protected virtual SalesDocumentEmailAttachmentCreator CreateAttachmentCreator()
        {
            return new SalesDocumentEmailAttachmentCreator(this.portal, this.documentService, businessItemTextService);
        }

        public override bool IsApplicable(ItemUniqueId itemUniqueId)
        {
            // True when the object id is a member of any of the four groups.
            return
                Constants.Sales.Groups.SalesDocuments.IsMember(itemUniqueId.Boid) ||
                Constants.Sales.Groups.DunningNotices.IsMember(itemUniqueId.Boid) ||
                Constants.Sales.Groups.Contracts.IsMember(itemUniqueId.Boid) ||
                Constants.Sales.Groups.ContractVersions.IsMember(itemUniqueId.Boid);
        }

        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            return messageType == BusinessItemEmailType.WebLink ? "SalesDocumentWebLink" : "SalesDocumentAttachment";
        }

        protected override Replacements GetReplacements(DocumentBase item, ItemUniqueId recipientUniqueId, int languageNumber, CultureInfo cultureInfo)
        {
            Replacements replacements = base.GetReplacements(item, recipientUniqueId, languageNumber, cultureInfo);
            replacements.Add("Currency", this.portal.Cache.GetItemTextShort(item.CurrencyId));
            replacements.Add("SalesDocument_Subject", item.Properties[Constants.Sales.Dimensions.SalesDocumentSubject].ValueAsString);
            // The remarks are run through FormattedTextConverter.ConvertToPlainText before
            // substitution.
            replacements.Add("SalesDocument_Remarks", Nortavex.Controls.FormattedTextConverter.ConvertToPlainText(item.Properties[Constants.Sales.Dimensions.SalesDocumentRemarks].ValueAsString));
            replacements.Add("SalesDocument_Number", item.Properties[Constants.Sales.Dimensions.SalesDocumentNumber].ValueAsInt32);
            replacements.AddDateDayOfMonthYear("SalesDocument_Date", item.DocumentDate);
            replacements.AddDateDayOfMonthYear("SalesDocument_DateDue", item.Properties[Constants.Sales.Dimensions.SalesDocumentDateDue].ValueAsDateTime);
            replacements.AddAmount("SalesDocument_AmountTotal", item.Properties[Constants.Sales.Dimensions.SalesDocumentAmountTotal].ValueAsDecimal);

            if (!string.IsNullOrEmpty(Constants.VNextIntegration.Registry.ServerBaseAddress.Value))
            {
                // With no server base address, no Url key is added; the subclasses add their own
                // links only under the same condition.
                replacements.AddRaw("Url", Constants.VNextIntegration.Registry.ServerBaseAddress.Value);
            }

            // Cached properties are added for the company, the company site and the employee whose
            // id is the logged-in user's.
            AddCachedProperties(new ItemUniqueId(item.CompanyId, Constants.Organization.Objects.Company.Id), replacements, languageNumber);
            AddCachedProperties(new ItemUniqueId(item.CompanySiteId, Constants.Organization.Objects.CompanySite.Id), replacements, languageNumber);
            AddCachedProperties(new ItemUniqueId(portal.User.ID, Constants.Organization.Objects.Employee.Id), replacements, languageNumber);
            return replacements;
        }

        protected void AddCachedProperties(ItemUniqueId itemUniqueId, Replacements replacements, int languageNumber)
        {
            // CachedProperties is split on semicolons, and null gives no keys. For example,
            // Name;City adds the keys Name and City, filled with the item text for [{Name}] and
            // [{City}].
            foreach (var cachedProperty in portal.ConfigurationInfo.BusinessObjectInfos[itemUniqueId.Boid].CachedProperties?.Split(';') ?? Array.Empty<string>())
            {
                var underlyingText = portal.Cache.GetItemText(itemUniqueId.Id, "[{" + cachedProperty + "}]");
                replacements.Add(cachedProperty, underlyingText);
            }
        }

        protected override async Task<Email> CreateEmail(DocumentBase item)
        {
            Email email = await base.CreateEmail(item);

            // The team and sender address are set only when the team id is non-zero and the
            // address is non-null; the project id is set in every case.
            var senderTeam = await new EmailSenderTeam(portal).GetSenderTeamEmail(item);
            if (senderTeam.teamId != 0 && senderTeam.from != null)
            {
                email.Properties[Constants.Activities.Fields.Activity_AssignedTo_Team_ID].Value = senderTeam.teamId;
                email.Properties[Constants.Activities.Fields.Activity_From].Value = senderTeam.from;
            }

            email.Properties[Constants.Activities.Fields.Activity_Project_ID].Value = item.ProjectId;
            return email;
        }

        protected override async Task<EmailRecipient> GetRecipient(DocumentBase item)
        {
            var documentRecipientData = await item.GetDefaultEmailRecipient();
            // A non-zero contact id makes the contact the recipient; otherwise the account is
            // used.
            var recipientUniqueId = documentRecipientData.AccountContactId != 0L
                ? new ItemUniqueId(documentRecipientData.AccountContactId, Constants.Accounts.Objects.Contact.Id)
                : new ItemUniqueId(documentRecipientData.AccountId, Constants.Accounts.Objects.Account.Id);
            return new EmailRecipient(recipientUniqueId, documentRecipientData.EmailAddress);
        }

        protected override Email AttachReports(DocumentBase item, Email email, BusinessItemEmailType emailType)
        {
            if (emailType != BusinessItemEmailType.WebLink)
            {
                using (var dbs = this.portal.CreateTransactionalDBScript())
                {
                    // The email is saved into the same script before the creator links files to
                    // email.UniqueId, so the email and its attachments are stored by the one
                    // Execute.
                    email.SaveAndCloseToDBScript(dbs);
                    using (SalesDocumentEmailAttachmentCreator documentEmailAttachmentCreator = CreateAttachmentCreator())
                    {
                        documentEmailAttachmentCreator.AttachReports(dbs, item, email);
                    }
                    dbs.Execute();
                }
                // Reopened after Execute, so the returned object is read back by its UniqueId
                // rather than being the instance saved above.
                email = portal.OpenTypedItem<Email>(email.UniqueId);
            }

            return email;
        }

        protected override string GetMessageSubject(DocumentBase item)
        {
            var subjectTemplate = Constants.Sales.Registry.SalesDocumentEmailSubjectTemplateString.Value;
            if (string.IsNullOrEmpty(subjectTemplate))
            {
                return base.GetMessageSubject(item);
            }

            // A template containing [{ is expanded by the document's ReplaceSQL; one without it is
            // returned as literal text.
            if (!string.IsNullOrEmpty(subjectTemplate) && subjectTemplate.IndexOf("[{", StringComparison.InvariantCultureIgnoreCase) > -1)
            {
                return item.ReplaceSQL(subjectTemplate, false);
            }

            return subjectTemplate;
        }

        protected override string GetEmbeddedTemplatesNamespace()
        {
            // Resolves to Nortavex.Business.Sales.ItemEmails.Templates.
            return typeof(SalesDocumentEmailService).Namespace + ".Templates";
        }
    }
}
