/*
 * Emails sales contracts: it claims contract items in place of the general sales document service,
 * picks contract template names and adds contract links to the replacements when a server base
 * address is configured.
 */
namespace Nortavex.Business.Sales.ItemEmails
{
    using Nortavex.Business.CRM.Documents;
    using Nortavex.Business.Common;
    using Nortavex.Business.Common.HtmlTemplates;
    using Nortavex.Business.Common.ItemEmails;
    using Nortavex.Business.SalesPurchase;
    using OblaTec.BusinessSuite.Sales.Documents;
    using OblaTec.BW2Browser;
    using Nortavex.ObjectModel;
    using Nortavex.Utils;
    using System.Globalization;
    using Nortavex.Business;

    public class SalesContractEmailService : SalesDocumentEmailService
    {
        public SalesContractEmailService(
            Portal portal,
            IDocumentService documentService,
            IEmailAddressService emailAddressService,
            IBusinessItemTextService businessItemTextService,
            ISalutationService salutationService) : base(portal, documentService, emailAddressService, businessItemTextService, salutationService)
        {
            // 10 here, against 20 in the SalesDocumentEmailService base.
            this.Order = 10;
        }

        public override bool IsApplicable(ItemUniqueId itemUniqueId)
        {
            // Compares one object id only, while the base checks whole groups such as Contracts
            // and ContractVersions.
            return itemUniqueId.Boid == Constants.Sales.Objects.Contract.Id;
        }

        protected override string GetRequestTemplateName(BusinessItemEmailType messageType)
        {
            return messageType == BusinessItemEmailType.WebLink ? "ContractWebLink" : "ContractAttachment";
        }

        protected override Replacements GetReplacements(DocumentBase item, ItemUniqueId recipientUniqueId, int languageNumber, CultureInfo cultureInfo)
        {
            // The base adds the shared sales document keys and the company, site and user
            // properties first. The contract links are added only when the server address is set:
            // for contract 42, Url joins the address with contracts/42, and ContractsUrl joins it
            // with contracts.
            Replacements replacements = base.GetReplacements(item, recipientUniqueId, languageNumber, cultureInfo);

            if (!string.IsNullOrEmpty(Constants.VNextIntegration.Registry.ServerBaseAddress.Value))
            {
                replacements.AddRaw("Url", UrlHelper.Combine(Constants.VNextIntegration.Registry.ServerBaseAddress.Value, string.Format("contracts/{0}", item.UniqueId.Id)));
                replacements.AddRaw("ContractsUrl", UrlHelper.Combine(Constants.VNextIntegration.Registry.ServerBaseAddress.Value, "contracts"));
            }

            return replacements;
        }
    }
}
