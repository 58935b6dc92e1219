/*
 * Dialog item that collects what a single financial document needs: dimension and account values
 * for a debit item and a credit item, company, company site, an optional tax code with its
 * accounting side, and a transaction text. OnCreate adds all of these as runtime properties, a
 * caller can then lock company, site or one account, and the user fills in the rest. Changing
 * either account reloads suggested texts and re-derives the tax code from the account pair;
 * changing the tax code switches the accounting side between required and locked. On OK the values
 * are copied into TransactionText and the two item-data properties, with the tax code attached to
 * the side the user chose.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite.Financials.Documents;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;

namespace Nortavex.Business.Finance.Processing.ManualMatching
{
    public class FinancialDocumentBuilderWizard : BusinessItem
    {
        /// <summary>
        /// Prefixes that turn each entry of documentItemRuntimeProperties into a debit and a credit
        /// property; the names below must match prefix plus template name.
        /// </summary>
        private const string DebitPrefix = "Runtime_Debit_";
        private const string CreditPrefix = "Runtime_Credit_";

        private const string TransactionTextPropertyName = "Runtime_Text";

        /// <summary>
        /// Equals DebitPrefix plus the FinancialAccount_ID template name, so it addresses the
        /// property OnCreate adds for that template.
        /// </summary>
        private const string DebitFinancialAccountPropertyName = "Runtime_Debit_FinancialAccount_ID";
        private const string CreditFinancialAccountPropertyName = "Runtime_Credit_FinancialAccount_ID";

        private const string CompanyPropertyName = "Runtime_Company_ID";
        private const string CompanySitePropertyName = "Runtime_CompanySite_ID";

        private const string TaxcodePropertyName = "Runtime_Taxcode_ID";
        private const string TaxcodeAccountingSidePropertyName = "Runtime_Tax_AccountingSide_ID";

        /// <summary>
        /// Templates for the per-side properties; each is added twice, once per prefix. Only the
        /// financial account is required. The names must stay in step with the reads in
        /// RuntimePropertiesToFinancialDocumentItemData.
        /// </summary>
        private static readonly RuntimeProperty[] documentItemRuntimeProperties = new[]
        {
            new RuntimeProperty { Name = "BusinessUnit_Dimension_ID", BrowseGuid = Constants.Finance.Objects.BusinessUnit.Guid },
            new RuntimeProperty { Name = "CostUnit_ID", BrowseGuid = Constants.Finance.Objects.CostUnit.Guid },
            new RuntimeProperty { Name = "FinancialAccount_ID", BrowseGuid = Constants.Finance.Objects.FinancialAccount.Guid, RequiresValue = true },
            new RuntimeProperty { Name = "Personnel_ID", BrowseGuid = Constants.Organization.Objects.Employee.Guid },
            new RuntimeProperty { Name = "ProfitCenter_Dimension_ID", BrowseGuid = Constants.Finance.Objects.ProfitCenter.Guid },
            new RuntimeProperty { Name = "Project_ID", BrowseGuid = Constants.Projects.Groups.Projects.Guid }
        };

        /// <summary>
        /// Created in OnCreate and used whenever an account changes to find the tax code for the
        /// account pair.
        /// </summary>
        private SingleDocumentTaxcodeService taxcodeService;

        /// <summary>
        /// Filled only by CopyWizardProperties when OK is clicked; before that they hold their
        /// defaults.
        /// </summary>
        public string TransactionText { get; private set; }
        public FinancialDocumentItemData CreditItemData { get; private set; }
        public FinancialDocumentItemData DebitItemData { get; private set; }
        public long CompanySiteId => base.Properties[CompanySitePropertyName].ValueAsInt64;
        private long DebitFinancialAccountId => base.Properties[DebitFinancialAccountPropertyName].ValueAsInt64;
        private long CreditFinancialAccountId => base.Properties[CreditFinancialAccountPropertyName].ValueAsInt64;

        /// <summary>
        /// Writes to properties that OnCreate adds, so it has to be called after the item is
        /// created. Company is always locked to the bank account's company, while the site is
        /// locked only when the bank account has one; otherwise the site browse is limited to
        /// active sites of that company.
        /// </summary>
        public void SetBankAccount(BankAccount bankAccount)
        {
            if (bankAccount.CompanyId == 0L)
            {
                throw new ArgumentException("Bank account should have a valid company");
            }
            base.Properties[CompanyPropertyName].Value = bankAccount.CompanyId;
            base.Properties[CompanyPropertyName].ReadOnly = true;
            base.Properties[CompanySitePropertyName].UserValidationRuleSQL = string.Format("CompanySite_Company_ID = {0} AND CompanySite_Active = 1", bankAccount.CompanyId);
            if (bankAccount.CompanySiteId != 0L)
            {
                base.Properties[CompanySitePropertyName].Value = bankAccount.CompanySiteId;
                base.Properties[CompanySitePropertyName].ReadOnly = true;
            }
        }

        /// <summary>
        /// Locks the account to the given id; used by a caller to force one side of the document.
        /// </summary>
        public void FixCreditFinancialAccount(long id)
        {
            FixFinancialAccount(id, CreditFinancialAccountPropertyName);
        }

        public void FixDebitFinancialAccount(long id)
        {
            FixFinancialAccount(id, DebitFinancialAccountPropertyName);
        }

        private void FixFinancialAccount(long id, string propertyName)
        {
            base.Properties[propertyName].Value = id;
            base.Properties[propertyName].ReadOnly = true;
        }

        protected override void OnCreate()
        {
            // Base creation runs first so the property collection exists before runtime properties
            // are added.
            base.OnCreate();
            taxcodeService = new SingleDocumentTaxcodeService(base.Portal);
            foreach (RuntimeProperty runtimeProperty in documentItemRuntimeProperties)
            {
                AddDocumentItemRuntimeProperty(runtimeProperty, DebitPrefix);
                AddDocumentItemRuntimeProperty(runtimeProperty, CreditPrefix);
            }
            BusinessProperty taxcodeProperty = base.Properties.Add(TaxcodePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal);
            taxcodeProperty.BrowseGUID = Constants.Finance.Objects.TaxCode.Guid;
            // Runtime properties set MustNotSave to false here, and the same setting is repeated
            // for each one added below.
            taxcodeProperty.MustNotSave = false;
            BusinessProperty accountingSideProperty = base.Properties.Add(TaxcodeAccountingSidePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal);
            accountingSideProperty.BrowseGUID = Constants.Finance.Objects.AccountingSide.Guid;
            accountingSideProperty.MustNotSave = false;
            BusinessProperty transactionTextProperty = base.Properties.Add(TransactionTextPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tString, true, PropertyInfo.ContentType.ctNormal);
            transactionTextProperty.RequiresValue = true;
            transactionTextProperty.MustNotSave = false;
            BusinessProperty companyProperty = base.Properties.Add(CompanyPropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal);
            companyProperty.RequiresValue = true;
            companyProperty.BrowseGUID = Constants.Organization.Objects.Company.Guid;
            companyProperty.MustNotSave = false;
            BusinessProperty companySiteProperty = base.Properties.Add(CompanySitePropertyName, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal);
            companySiteProperty.RequiresValue = true;
            companySiteProperty.BrowseGUID = Constants.Organization.Objects.CompanySite.Guid;
            companySiteProperty.MustNotSave = false;
            // Called last, after both tax properties exist; with no tax code yet it leaves the
            // accounting side locked and optional.
            UpdateTaxcodeAccountingSide();
        }

        private void AddDocumentItemRuntimeProperty(RuntimeProperty runtimeProperty, string prefix)
        {
            BusinessProperty businessProperty = base.Properties.Add(prefix + runtimeProperty.Name, BusinessProperty.BusinessPropertyDataTypeEnum.tInteger, true, PropertyInfo.ContentType.ctNormal);
            businessProperty.BrowseGUID = runtimeProperty.BrowseGuid;
            businessProperty.MustNotSave = false;
            // Only templates flagged as required mark their property; the rest keep the default
            // from Add.
            if (runtimeProperty.RequiresValue)
            {
                businessProperty.RequiresValue = true;
            }
        }

        protected override void OnPropertyChanged(BusinessProperty sender, object OldValue)
        {
            base.OnPropertyChanged(sender, OldValue);
            string name = sender.Name;
            // Only the tax code and the two financial accounts are handled; any other property
            // returns at once.
            if (!(name == TaxcodePropertyName))
            {
                if (!(name == "Runtime_Debit_FinancialAccount_ID") && !(name == "Runtime_Credit_FinancialAccount_ID"))
                {
                    return;
                }
            }
            else
            {
                // A tax code change only toggles the accounting side; texts and the tax lookup are
                // left alone.
                UpdateTaxcodeAccountingSide();
                return;
            }
            // Reached only for a debit or credit account change; the text list is reloaded first,
            // which replaces any text already typed.
            FillStandardTexts();
            // Both account ids are read even if one is still empty; the service decides from the
            // pair.
            SingleDocumentTaxcodeService.SingleDocumentTax taxcodeByFinancialAccounts = taxcodeService.GetTaxcodeByFinancialAccounts(CreditFinancialAccountId, DebitFinancialAccountId);
            // When tax is allowed the suggested code and side are written together; otherwise the
            // code is cleared and locked so no tax can be entered for this pair.
            if (taxcodeByFinancialAccounts.IsTaxAllowed)
            {
                base.Properties[TaxcodePropertyName].ReadOnly = false;
                base.Properties[TaxcodePropertyName].Value = taxcodeByFinancialAccounts.TaxCodeId;
                base.Properties[TaxcodeAccountingSidePropertyName].Value = taxcodeByFinancialAccounts.AccountingSideId;
            }
            else
            {
                base.Properties[TaxcodePropertyName].Value = null;
                base.Properties[TaxcodePropertyName].ReadOnly = true;
            }
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            base.OnControlEvent(sender, e);
            if (sender.Name == "btnOk" && e.Name == "Click")
            {
                // The side becomes required only while a tax code is set, and this is set right
                // before CheckDataComplete so the check sees it.
                base.Properties[TaxcodeAccountingSidePropertyName].RequiresValue = !base.Properties[TaxcodePropertyName].IsEmpty;
                base.CheckDataComplete();
                // Copies before the dialog result is set, so if copying throws the result is not
                // set to OK.
                CopyWizardProperties();
                // The caller reads DebitItemData, CreditItemData, CompanySiteId and
                // TransactionText once ShowDialog returns OK.
                base.DialogResult = BW2DialogResult.OK;
            }
            else if (sender.Name == "btnSaveBookingText" && e.Name == "Click")
            {
                // Saves the current text for the current account pair; the dialog stays open.
                SaveStandardText();
            }
        }

        private void CopyWizardProperties()
        {
            DebitItemData = RuntimePropertiesToFinancialDocumentItemData("Runtime_Debit_");
            CreditItemData = RuntimePropertiesToFinancialDocumentItemData("Runtime_Credit_");
            TransactionText = base.Properties[TransactionTextPropertyName].ValueAsString;
            long taxcodeId = base.Properties[TaxcodePropertyName].ValueAsInt64;
            // A tax code of 0 leaves TaxcodeId unset on both items.
            if (taxcodeId != 0L)
            {
                long accountingSideId = base.Properties[TaxcodeAccountingSidePropertyName].ValueAsInt64;
                // The tax code goes to only one item, chosen by the side; for example, the
                // debit-side dimension id puts it on DebitItemData and leaves CreditItemData
                // without a tax code.
                if (accountingSideId == Constants.Finance.Dimensions.AccountingSideDebit.Id)
                {
                    DebitItemData.TaxcodeId = taxcodeId;
                    return;
                }
                if (accountingSideId == Constants.Finance.Dimensions.AccountingSideCredit.Id)
                {
                    CreditItemData.TaxcodeId = taxcodeId;
                    return;
                }
                // A tax code with a side that is neither debit nor credit ends the copy with an
                // exception.
                throw new InvalidOperationException("Tax code accounting side is not selected");
            }
        }

        /// <summary>
        /// Reads the six per-side properties for one prefix; the prefix must be one of the two used
        /// when they were added.
        /// </summary>
        private FinancialDocumentItemData RuntimePropertiesToFinancialDocumentItemData(string prefix)
        {
            return new FinancialDocumentItemData
            {
                BusinessUnitId = base.Properties[prefix + "BusinessUnit_Dimension_ID"].ValueAsInt64,
                CostUnitId = base.Properties[prefix + "CostUnit_ID"].ValueAsInt64,
                FinancialAccountId = base.Properties[prefix + "FinancialAccount_ID"].ValueAsInt64,
                PersonnelId = base.Properties[prefix + "Personnel_ID"].ValueAsInt64,
                ProfitCenterId = base.Properties[prefix + "ProfitCenter_Dimension_ID"].ValueAsInt64,
                ProjectId = base.Properties[prefix + "Project_ID"].ValueAsInt64
            };
        }

        private void UpdateTaxcodeAccountingSide()
        {
            BusinessProperty businessProperty = base.Properties[TaxcodeAccountingSidePropertyName];
            // Clearing the side with ManagedValue when the tax code is empty keeps a stale side
            // from being copied later.
            if (base.Properties[TaxcodePropertyName].IsEmpty)
            {
                businessProperty.RequiresValue = false;
                businessProperty.ManagedValue = null;
                businessProperty.ReadOnly = true;
            }
            else
            {
                businessProperty.ReadOnly = false;
                businessProperty.RequiresValue = true;
            }
        }

        private void FillStandardTexts()
        {
            IEnumerable<string> standardTexts = Enumerable.Empty<string>();
            try
            {
                // Texts are requested only when both accounts are set; with either missing the
                // list stays empty and the text is cleared below.
                if (DebitFinancialAccountId != 0L && CreditFinancialAccountId != 0L)
                {
                    // Blocks on the async call with Result; a failure in the service then surfaces
                    // as an exception in this try block.
                    standardTexts = ContainerFactory.GetItem<IFinancialDocumentTextService>(null).GetTextsAsync(DebitFinancialAccountId, CreditFinancialAccountId).Result.ToList();
                }
            }
            catch (Exception message)
            {
                base.Portal.Trace.Log(message, "Failed to load standard texts", this);
            }
            BusinessProperty businessProperty = base.Properties[TransactionTextPropertyName];
            ListItems listItems = null;
            // With no texts the list is set to null instead of an empty list.
            if (standardTexts.Any())
            {
                listItems = new ListItems(false);
                foreach (string item in standardTexts)
                {
                    listItems.Add(item, item);
                }
            }
            businessProperty.ListItems = listItems;
            // Preselects the first suggestion, or null when there are none, which clears the typed
            // text.
            businessProperty.Value = standardTexts.FirstOrDefault();
            // Not strict, so the user may type a text that is not in the list.
            businessProperty.ListStrict = false;
        }

        private void SaveStandardText()
        {
            string transactionText = base.Properties[TransactionTextPropertyName].ValueAsString;
            // All three values are needed to store a text for an account pair; if any is missing
            // the user gets an information message and nothing is saved.
            if (DebitFinancialAccountId == 0L || CreditFinancialAccountId == 0L || string.IsNullOrEmpty(transactionText))
            {
                base.ShowInformation<IInteractive>("MissingFieldInformation", "Prime");
            }
            else if (!ContainerFactory.GetItem<IFinancialDocumentTextService>(null).SaveTextAsync(transactionText, DebitFinancialAccountId, CreditFinancialAccountId).Result)
            {
                base.ShowInformation<IInteractive>("BookingTextCombinationAlreadyInDB", "Prime");
            }
        }

        /// <summary>
        /// Template for one per-side property: name suffix, browse target and whether a value is
        /// required.
        /// </summary>
        private class RuntimeProperty
        {
            public string Name { get; set; }
            public string BrowseGuid { get; set; }
            public bool RequiresValue { get; set; }
        }
    }
}
