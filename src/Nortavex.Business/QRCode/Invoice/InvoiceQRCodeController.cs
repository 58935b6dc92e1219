/*
 * Builds a wizard in which the user reviews QR-code invoice data and links each invoice to an
 * account before applying it. Init must be called with a business item before GetWizard, because
 * building the model reads the item's portal, host, translations and images. GetModel turns each
 * InvoiceInfo into a model item and resolves account and country IDs through database lookups that
 * are cached for each call. It also attaches callbacks for validation, applying, browsing and
 * creating accounts, and each callback runs through the item's ExecuteAsInteractive.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants.Accounts;
using static Nortavex.Business.Constants.Common;
using Nortavex.Controls;
using Nortavex.Controls.QRCode.Invoice;
using Nortavex.Utils;

namespace Nortavex.Business.QRCode.Invoice
{
    internal class InvoiceQRCodeController : IInvoiceQRCodeController
    {
        private readonly IInvoiceQRCodeView wizard;

        /// <summary>
        /// Set by Init. Every model-building step and every callback uses it.
        /// </summary>
        private BusinessItem item;

        public InvoiceQRCodeController(IInvoiceQRCodeView wizard)
        {
            this.wizard = wizard;
        }

        public void Init(BusinessItem item)
        {
            this.item = item;
        }

        public async Task<IModalView> GetWizard(IEnumerable<InvoiceInfo> invoices, Action<UpdateInfo> updateAction)
        {
            var model = await GetModel(invoices, updateAction);
            wizard.Init(model);
            return wizard;
        }

        private async Task<InvoiceQRCodeModel> GetModel(IEnumerable<InvoiceInfo> invoices, Action<UpdateInfo> updateAction)
        {
            // Caches that live for one GetModel call, keyed by IBAN and by country code. Invoices
            // that share an IBAN or country need only one lookup.
            Dictionary<string, long> accountIds = new();
            Dictionary<string, long> countryIds = new();

            // Maps each model item back to its source invoice, so the browse and create callbacks
            // can read the creditor data.
            var items = new Dictionary<InvoiceQRCodeModelItem, InvoiceInfo>();

            // Invoices are handled one after another, so a lookup cached for an earlier invoice is
            // reused by later ones.
            foreach (var invoice in invoices)
            {
                var modelItem = await GetModelItem(invoice, accountIds, countryIds);
                items.Add(modelItem, invoice);
            }

            return new InvoiceQRCodeModel
            {
                Items = items.Keys.ToList(),
                Layout = new InvoiceQRCodeModelLayout
                {
                    Skin = item.Host.Skin,
                    Title = item.Portal.Translation.GetTranslationText("QRCodeDataWizard"),
                    ViewIcon = item.Portal.Images.GetIcon("Wizard"),
                    CreditorCaption = item.Portal.Translation.GetTranslationText("Creditor"),
                    AccountCaption = item.Portal.Translation.GetTranslationText("Account"),
                    IbanCaption = item.Portal.Translation.GetTranslationText("IBANNumber"),
                    ReferenceCaption = item.Portal.Translation.GetTranslationText("*ReferenceNumber"),
                    AmountCaption = item.Portal.Translation.GetTranslationText("Amount"),
                    CurrencyCaption = item.Portal.Translation.GetTranslationText("Currency"),
                    MessageCaption = item.Portal.Translation.GetTranslationText("Message"),
                    InformationCaption = item.Portal.Translation.GetTranslationText("Information"),
                    BackColor = item.Host.Container.Backcolor,
                    OkCaption = item.Portal.Translation.GetTranslationText("OK"),
                    CancelCaption = item.Portal.Translation.GetTranslationText("Cancel"),
                    BrowseAccountImage = item.Portal.Images.GetImage("ShowViewBrowser", new Size(16, 16)),
                    CreateAccountImage = item.Portal.Images.GetImage("clbaddress", new Size(16, 16))
                },
                ValidationFunc = modelItem =>
                {
                    // isValid is set only after both checks pass. A thrown LocalizableException
                    // skips the assignment, so the result stays false.
                    bool isValid = false;
                    item.ExecuteAsInteractive(_ =>
                    {
                        if (modelItem == null)
                        {
                            throw new LocalizableException("SelectionRecordError", "Please select a record!");
                        }

                        if (modelItem.AccountId == 0)
                        {
                            throw new LocalizableException("AccountNotFound", "Account not found!");
                        }

                        isValid = true;
                    });
                    return isValid;
                },
                Action = modelItem =>
                {
                    item.ExecuteAsInteractive(_ =>
                    {
                        Update(modelItem, updateAction);
                    });
                },
                BrowseAccountAction = modelItem =>
                {
                    bool hasChanges = false;
                    item.ExecuteAsInteractive(_ =>
                    {
                        var invoice = items[modelItem];
                        MessageBoxButton button = default;
                        var oldValue = modelItem.AccountId;
                        // When no account is linked yet, the browser opens with the creditor name
                        // as the search text. Otherwise it opens on the current account ID.
                        modelItem.AccountId = modelItem.AccountId == 0
                            ? item.Browse(Constants.Accounts.Groups.Accounts.Guid, invoice.Creditor.Name, string.Empty, string.Empty, ref button)
                            : item.Browse(Constants.Accounts.Groups.Accounts.Guid, modelItem.AccountId, string.Empty, string.Empty, ref button);

                        // If the ID did not change, hasChanges stays false and the account name is
                        // left untouched.
                        if (modelItem.AccountId == oldValue)
                        {
                            return;
                        }

                        // A browse result of 0 clears the name. Any other ID takes its medium text
                        // from the cache.
                        modelItem.AccountName = modelItem.AccountId == 0
                            ? string.Empty
                            : item.Portal.Cache.GetItemTextMedium(modelItem.AccountId);

                        hasChanges = true;
                    });
                    return hasChanges;
                },
                CreateAccountAction = modelItem =>
                {
                    bool hasChanges = false;
                    item.ExecuteAsInteractive(_ =>
                    {
                        var account = item.CreateItem(Constants.Accounts.Objects.Account.Guid, false);
                        try
                        {
                            var invoice = items[modelItem];
                            account.Properties["Account_LastName"].Value = invoice.Creditor.Name;
                            account.Properties["Account_Street"].Value = invoice.Creditor.PostalAddress.Street;
                            account.Properties["Account_HouseNumber"].Value = invoice.Creditor.PostalAddress.HouseNumber;
                            account.Properties["Account_PostalCode"].Value = invoice.Creditor.PostalAddress.PostalCode;
                            account.Properties["Account_City"].Value = invoice.Creditor.PostalAddress.City;
                            // CountryId is 0 when GetModelItem found no single matching country.
                            // In that case the country field is left unset.
                            if (modelItem.CountryId != 0)
                            {
                                account.Properties["Account_Country_Dimension_ID"].Value = modelItem.CountryId;
                            }
                            account.ShowDialog();
                            // An ID of 0 after the dialog means the account was not saved, so the
                            // model item keeps its values.
                            hasChanges = account.ID != 0;
                            if (!hasChanges)
                            {
                                return;
                            }

                            modelItem.AccountId = account.ID;
                            modelItem.AccountName = modelItem.AccountId == 0
                                ? string.Empty
                                : item.Portal.Cache.GetItemTextMedium(modelItem.AccountId);
                        }
                        finally
                        {
                            // This runs on every exit, including the early return and exceptions.
                            // It closes the account item unless it is already closed.
                            if (account != null && !account.IsClosed)
                            {
                                account.Close();
                                account = null;
                            }
                        }
                    });
                    return hasChanges;
                }
            };
        }


        private async Task<InvoiceQRCodeModelItem> GetModelItem(InvoiceInfo invoice, IDictionary<string, long> accountIds, IDictionary<string, long> countryIds)
        {
            // Empty IBANs are never cached. Each such invoice calls GetAccountId again, which
            // returns 0 for them without a query.
            if (!accountIds.TryGetValue(invoice.Iban, out long accountId))
            {
                accountId = await GetAccountId(invoice);
                if (!invoice.Iban.IsEmpty())
                {
                    accountIds.Add(invoice.Iban, accountId);
                }
            }

            // A null creditor, address or country code falls back to the empty key. That key is
            // never added, so GetCountryId runs each time and returns 0.
            if (!countryIds.TryGetValue(invoice?.Creditor?.PostalAddress?.CountryCode ?? string.Empty, out long countryId))
            {
                countryId = await GetCountryId(invoice);
                // The null-conditional chain yields null when any part is missing, and ?? false
                // turns that into false. Only a non-empty country code is cached.
                if (!invoice?.Creditor?.PostalAddress?.CountryCode.IsEmpty() ?? false)
                {
                    countryIds.Add(invoice.Creditor.PostalAddress.CountryCode, countryId);
                }
            }

            return new InvoiceQRCodeModelItem
            {
                AccountId = accountId,
                AccountName = accountId == 0
                    ? string.Empty
                    : item.Portal.Cache.GetItemTextMedium(accountId),
                CreditorInfo = GetCreditorInfo(invoice),
                CountryId = countryId,
                Iban = invoice.Iban,
                ReferenceNumber = invoice.Reference?.Number,
                Amount = invoice.Amount.Value,
                CurrencyCode = invoice.Amount.CurrencyCode,
                Message = invoice.Message,
                Information = invoice.Information,
            };
        }

        /// <summary>
        /// Returns the account of a payment detail whose account number equals the IBAN. It returns
        /// 0 when the IBAN is empty or no row matches. If several rows match, TOP 1 takes whichever
        /// one the database returns first.
        /// </summary>
        private async Task<long> GetAccountId(InvoiceInfo invoice)
        {
            if (invoice.Iban.IsEmpty())
            {
                return 0;
            }

            var script = @$"
SELECT TOP 1 [AccountPaymentDetail_Account_ID] 
FROM [dbo].[terpAccountsPaymentDetails] 
WHERE [AccountPaymentDetail_AccountNumber] = {BW2GlobalModule.CDBStr(invoice.Iban)}";

            var table = await item.Portal.GetTableAsync(script);
            return table.RowCount > 0 ? table.GetValueAsInt64(0, "AccountPaymentDetail_Account_ID") : 0;
        }

        private void Update(InvoiceQRCodeModelItem modelItem, Action<UpdateInfo> updateAction)
        {
            // With no callback, the edited values are not passed on anywhere.
            if (updateAction == null)
            {
                return;
            }

            // The currency code is turned into a currency ID, because UpdateInfo carries the ID
            // and not the code.
            var currency = CurrencyCalculatorFactory.Instance.GetCurrency(modelItem.CurrencyCode);
            var updateInfo = new UpdateInfo()
            {
                AccountId = modelItem.AccountId,
                Amount = modelItem.Amount,
                CurrencyId = currency.Id,
                Iban = modelItem.Iban,
                ReferenceNumber = modelItem.ReferenceNumber,
                Message = modelItem.Message,
                Information = modelItem.Information
            };
            updateAction(updateInfo);
        }

        private string GetCreditorInfo(InvoiceInfo invoice)
        {
            // The creditor name, followed by ", " and the country code when one is present, for
            // example a name followed by ", CH".
            var creditor = new List<string>
            {
                invoice.Creditor.Name,
            };

            if (!invoice.Creditor.PostalAddress.CountryCode.IsEmpty())
            {
                creditor.Add(invoice.Creditor.PostalAddress.CountryCode);
            }

            return string.Join(", ", creditor);
        }

        private async Task<long> GetCountryId(InvoiceInfo invoice)
        {
            // A missing creditor, missing address, or empty code returns 0 without a query.
            if (invoice?.Creditor?.PostalAddress?.CountryCode.IsEmpty() ?? true)
            {
                return 0;
            }
            var search = ContainerFactory.GetItem<IFullTextSearch>().GetFulltextSearchSQL(invoice.Creditor.PostalAddress.CountryCode, Constants.Common.Objects.Country.Id, "Dimension_ID");
            var script = $"SELECT [Dimension_ID] FROM [dbo].[terpDimensions] WHERE [Dimension_BOID] = {Constants.Common.Objects.Country.Id} AND {search}";

            var table = await item.Portal.GetTableAsync(script);
            // Only exactly one full-text match counts. Zero matches, or several ambiguous ones,
            // give 0, so the country stays unset.
            return table.RowCount == 1 ? table.GetValueAsInt64(0, "Dimension_ID") : 0;
        }
    }
}
