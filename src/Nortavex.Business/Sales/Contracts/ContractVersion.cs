/*
 * Models one version of a versioned contract as a sales document. Properties copied from the
 * contract through CopyContractProperties are locked in OnPropertyValidate, unless the copy is
 * running or the user is a solution developer. Once a version has debtor documents it becomes
 * read-only and cannot be deleted; otherwise, deleting it also deletes its line items. Several
 * base document behaviours are switched off by empty overrides. SetNextInvoicingPeriod moves the
 * parent contract on and queues its save into the caller's script.
 */
using System;
using System.Linq;

using OblaTec.BW2Browser;
using OblaTec.BusinessSuite.Sales.Documents;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Global;
using Nortavex.BW2Client.Extensions;
using static Nortavex.Business.Constants;
using static Nortavex.Business.Constants.Sales.Dimensions;
using static Nortavex.Business.Constants.Sales.Objects;

namespace Nortavex.Business.Sales.Contracts
{
    public class ContractVersion : DocumentBase, IContractToInvoiceSourceDocument
    {
        /// <summary>
        /// True only while CopyContractProperties runs; during that time OnPropertyValidate accepts
        /// writes to contract-managed properties.
        /// </summary>
        private bool contractPropertiesUnlocked;

        public ContractInvoicingPeriod InvoicingPeriod
        {
            // Builds a new object on each get from the current period dimension and start date. It
            // throws when the period dimension is 0.
            get { return new ContractInvoicingPeriod(this); }
        }

        private BusinessProperty PropertyContractId
        {
            get { return this.Properties["SalesDocument_Abo_SalesDocument_ID"]; }
        }

        private BusinessProperty PropertyStartDate
        {
            get { return this.Properties["SalesDocument_DateStart"]; }
        }

        private BusinessProperty PropertyEndDate
        {
            get { return this.Properties["SalesDocument_DateEnd"]; }
        }

        public void SetContract(long contractId)
        {
            // Only an unsaved version (ID 0) can be linked, and the contract ID must be non-zero.
            if (this.ID != 0)
            {
                throw new InvalidOperationException("Existing versions cannot be assigned to another contract");
            }

            if (contractId == 0)
            {
                throw new ArgumentException("contractId");
            }

            this.PropertyContractId.Value = contractId;
        }

        public void SetVersionDates(ContractVersionInfo versionDates)
        {
            if (this.EditStatusId != EditStatusInProcess.Id)
            {
                throw new BW2SecurityException("Version start and end dates can be changed only in status [InProcess]");
            }

            this.PropertyStartDate.ManagedValue = versionDates.StartDate;
            // A missing end date is stored as DateTime.MinValue, which the
            // ContractVersionInfo.EndDate setter turns into null (open-ended).
            this.PropertyEndDate.ManagedValue = versionDates.EndDate.HasValue
                ? versionDates.EndDate.Value
                : DateTime.MinValue;
        }

        public void CopyContractProperties(BusinessItem biContract)
        {
            // The flag is reset in finally, so a failed copy cannot leave the managed properties
            // writable.
            this.contractPropertiesUnlocked = true;
            try
            {
                foreach (var property in this.Properties.GetProperties())
                {
                    if (this.IsManagedByContract(property))
                    {
                        // Copies by property name, so the contract item needs a property with each
                        // managed name.
                        property.ManagedValue = biContract.Properties[property.Name].Value;
                    }
                }
            }
            finally
            {
                this.contractPropertiesUnlocked = false;
            }
        }

        public bool IsManagedByContract(BusinessProperty property)
        {
            // System, Item_-prefixed, code-added, auto-numbered and already managed properties are
            // never taken from the contract.
            if (property.IsSystem
                || property.Name.StartsWith("Item_", StringComparison.InvariantCultureIgnoreCase)
                //  Dit is een dynamisch VelditemName veld, deze is niet nodig...
                || property.AddedByCode
                || property.AutoNumberType != PropertyInfo.AutoNumberType.No
                || property.IsManaged)
            {
                return false;
            }

            // Start date, end date and contract link are excluded, so OnPropertyValidate does not
            // block changes to them.
            if (property == this.PropertyStartDate
                || property == this.PropertyEndDate
                || property == this.PropertyContractId)
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// These empty overrides switch off base account defaults, document copy, due date and auto
        /// numbering for versions.
        /// </summary>
        protected override void SetDefaultValuesAccountRelated()
        { }

        protected override void SetAccountRelatedProperties()
        { }

        public override void CopyDocument(string documentGuid, long AccountID = 0, long ProjectId = 0, bool RecalculatePrices = false)
        { }

        public override void SetDateDue(bool forceRefresh)
        { }

        public override DateTime DocumentValueDate
        {
            get { return PropertyStartDate.ValueAsDateTime; }
        }

        protected override void OnPropertyValidate(BusinessProperty sender, ref object NewValue, ref bool cancel)
        {
            // Returning with cancel set skips the base validation entirely for a blocked property.
            if (!this.contractPropertiesUnlocked
                && !this.Portal.User.IsSolutionDeveloper
                && IsManagedByContract(sender))
            {
                cancel = true;
                return;
            }

            base.OnPropertyValidate(sender, ref NewValue, ref cancel);
        }

        public static void OnDeleteItem(long ItemID,
            BusinessObjectInfo BOI,
            DeleteInfo DeleteInfo)
        {
            // Deletion is refused if the repository finds any debtor document for this version.
            bool hasInvoices = Nortavex.ContainerFactory
                .GetItem<IContractVersionRepository>()
                .LoadVersionDebtorDocuments(ItemID).Any();

            if (hasInvoices)
            {
                throw new LocalizableException(
                    "ContractVersionDeleteFailsDueToInvoices",
                    "Contract version cannot be deleted because it has invoices");
            }

            string query =
$@"SELECT SalesDocumentItem_ID, SalesDocumentItem_BOID
FROM terpSalesDocumentsItems
WHERE SalesDocumentItem_SalesDocument_ID = {ItemID}";

            // Each line item of the version is passed to DeleteInfo with its ID and BOID, so the
            // lines are deleted together with the version.
            foreach (var row in 
                DeleteInfo.Portal.GetTableNoCacheUpdate(query).GetTableRows()
                .Select(r => new { Id = Convert.ToInt64(r["SalesDocumentItem_ID"]), Boid = Convert.ToInt64(r["SalesDocumentItem_BOID"]) }))
            {
                DeleteInfo.DeleteItem(row.Id, row.Boid);
            }
        }

        protected override void SetAutoNumberFilter()
        { }

        public override void SetAutoNumber()
        { }

        protected override void SetReadOnly()
        {
            base.SetReadOnly();

            // generally we don't care about the first-time comdination of statuses,
            // we simply prohibit changing something, when an invoice (DebtorDocument) exists for this version.
            if (!this.ReadOnly)
            {
                // The repository is queried only when the base left the version writable. Any
                // invoice found then makes the version read-only.
                bool hasInvoices = Nortavex.ContainerFactory
                    .GetItem<IContractVersionRepository>()
                    .LoadVersionDebtorDocuments(this.ID).Any();

                if (hasInvoices)
                {
                    this.ReadOnly = true;
                }
            }
        }

        public void SetNextInvoicingPeriod(DBScript dbs)
        {
            // Opens the parent contract by its ID and the VersionedContract object ID. The save
            // goes into dbs, and the item is closed in finally even if setting the period fails.
            var contract = (VersionedContract) this.Portal.OpenItem(
                PropertyContractId.ValueAsInt64,
                Constants.Sales.Objects.VersionedContract.Id,
                BusinessItem.OpenStyle.Normal);

            try
            {
                contract.SetNextInvoicingPeriod();
                contract.SaveAndCloseToDBScript(dbs, false);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(contract);
            }
        }
    }
}
