using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BusinessSuite.Cases;
using OblaTec.BusinessSuite.Sales.Documents;
using Nortavex.Business;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Sales.SupportRequestConversion
{
    /// <summary>
    /// Converts a set of SalesDocumentItems into new SupportRequest 
    /// </summary>
    public class SupportRequestConversion : ISupportRequestConversion
    {
        protected readonly Portal portal;

        /// <summary>
        /// Initializes a new instance of the <see cref="SupportRequestConversion"/> class.
        /// </summary>
        /// <param name="portal">The portal.</param>
        public SupportRequestConversion(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Converts the document.
        /// </summary>
        /// <param name="salesDocumentId">The sales document identifier.</param>
        /// <param name="salesDocumentItemIds">The sales document item ids.</param>
        /// <param name="parameters">The parameters.</param>
        /// <returns></returns>
        public virtual ItemUniqueId ConvertDocument(long salesDocumentId, List<long> salesDocumentItemIds, SupportRequestConversionParameters parameters)
        {
            ItemUniqueId result = ItemUniqueId.Empty;
            using (DBScript dbs = portal.CreateDBScript())
            {
                dbs.AddBeginTransaction();
                dbs.AddCommitAllTransactionsOnExecute();
                // Batches of more than 100 lines run on the server with a longer timeout.
                if (salesDocumentItemIds != null && salesDocumentItemIds.Count > 100)
                {
                    dbs.ExecuteOnServer = true;
                    dbs.Timeout += 30000;
                }
                // The new request's ID is known only after the script runs. It is read back
                // through the GUID recorded while the script was being built.
                result = ConvertSupportRequestToDBScript(salesDocumentId, salesDocumentItemIds, parameters, dbs);
                var resultSet = dbs.Execute();
                result = new ItemUniqueId(dbs.GetResolvedID(resultSet, result.Guid), result.Boid, result.Guid);
            }
            return result;
        }

        /// <summary>
        /// Converts the support request to DBScript.
        /// </summary>
        /// <param name="salesDocumentId">The sales document identifier.</param>
        /// <param name="salesDocumentItemIds">The sales document item ids.</param>
        /// <param name="parameters">The parameters.</param>
        /// <param name="dbs">The DBS.</param>
        /// <returns></returns>
        public virtual ItemUniqueId ConvertSupportRequestToDBScript(long salesDocumentId, List<long> salesDocumentItemIds, SupportRequestConversionParameters parameters, DBScript dbs)
        {
            // An empty selection is rejected. A null list throws here as well, before any document
            // is opened.
            if (!salesDocumentItemIds.Any())
            {
                throw new ArgumentException("List of items cannot be empty");
            }
            SupportRequest tbi = null;
            // The source document is opened read-only and closed in finally on every path. It is
            // saved only if a hook changed it.
            DocumentBase sbi = (DocumentBase)portal.OpenItem(salesDocumentId, BusinessItem.OpenStyle.OpenReadOnly);
            int number = 0;
            try
            {
                number = sbi.Properties["SalesDocument_Number"].ValueAsInt32;
                tbi = CreateTargetDocument(sbi, parameters);
                OnAfterCreateDocument(tbi, sbi, parameters);
                OnBeforeCopyItems(tbi, sbi, salesDocumentItemIds, parameters, dbs);
                CopyDocumentItems(tbi, sbi, salesDocumentItemIds, parameters, dbs);
                OnAfterCopyItems(tbi, sbi, salesDocumentItemIds, parameters, dbs);
                if (sbi.NeedsSave())
                {
                    sbi.SaveAndCloseToDBScript(dbs);
                }
            }
            catch (Exception ex)
            {
                // The document number is logged with the ID. It is 0 if the failure came before
                // the number was read.
                portal.Trace.Log(ex, string.Format("Conversion failed for document {0} / {1}: {2}", number, salesDocumentId, ex.Message), this);
                throw;
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(sbi);
            }

            // Product item creation is completed before the request itself is saved into the same
            // script.
            tbi.CompleteProductItemCreationToDbscript(dbs);
            tbi.SaveAndCloseToDBScript(dbs);
            return tbi.UniqueId;
        }

        /// <summary>
        /// Creates the target document.
        /// </summary>
        /// <param name="sbi">The sbi.</param>
        /// <param name="parameters">The parameters.</param>
        /// <returns></returns>
        protected virtual SupportRequest CreateTargetDocument(DocumentBase sbi, SupportRequestConversionParameters parameters)
        {
            // The new request is filled with the source document's company, account, project and
            // personnel. It links back to that document through Case_Item_ID.
            SupportRequest tbi = (SupportRequest)portal.CreateItem(Constants.CustomerServices.Objects.SupportRequest.Guid);

            tbi.Properties["Case_Subject"].ManagedValue = parameters.Subject;
            tbi.Properties["Runtime_DeliveryNote_Company_ID"].ManagedValue = sbi.Properties["SalesDocument_Company_ID"].ValueAsInt64;
            tbi.Properties["Runtime_DeliveryNote_CompanySite_ID"].ManagedValue = sbi.Properties["SalesDocument_CompanySite_ID"].ValueAsInt64;
            tbi.Properties["Runtime_DeliveryNote_Controlling_Personnel_ID"].ManagedValue = sbi.Properties["SalesDocument_Controlling_Personnel_ID"].ValueAsInt64;
            tbi.Properties["Case_Account_ID"].ManagedValue = sbi.Properties["SalesDocument_Account_ID"].ValueAsInt64;
            tbi.Properties["Case_AccountContact_ID"].ManagedValue = sbi.Properties["SalesDocument_AccountContact_ID"].ValueAsInt64;
            tbi.Properties["Case_Project_ID"].ManagedValue = sbi.Properties["SalesDocument_Project_ID"].ValueAsInt64;
            tbi.Properties["Case_MaintenanceObject_ID"].ManagedValue = sbi.Properties["SalesDocument_MaintenanceObject_ID"].ValueAsInt64;
            tbi.Properties["Case_Item_ID"].ManagedValue = sbi.ID;
            tbi.Properties["Case_AssignedTo_Team_ID"].ManagedValue = parameters.TeamId;
            tbi.Properties["Case_Status_Dimension_ID"].ManagedValue = tbi.GetStatusInProgressGUID();
            tbi.Properties["Case_Personnel_ID"].ManagedValue = sbi.Properties["SalesDocument_Personnel_ID"].ValueAsInt64;
            // The warehouse is set only when delivery is needed.
            if (parameters.RequiresDelivery)
            {
                tbi.Properties["Runtime_DeliveryNote_Warehouse_ID"].ManagedValue = parameters.WarehouseId;
            }
            return tbi;
        }


        /// <summary>
        /// Called when [after create document].
        /// can be overriden by downstream projects
        /// </summary>
        /// <param name="tbi">The TBI.</param>
        /// <param name="sbi">The sbi.</param>
        /// <param name="parameters">The parameters.</param>
        protected virtual void OnAfterCreateDocument(SupportRequest tbi, DocumentBase sbi, SupportRequestConversionParameters parameters)
        {
        }

        /// <summary>
        /// Called when [before copy items].
        /// can be overriden by downstream projects
        /// </summary>
        /// <param name="tbi">The TBI.</param>
        /// <param name="sbi">The sbi.</param>
        /// <param name="salesDocumentItemIds">The sales document item ids.</param>
        /// <param name="parameters">The parameters.</param>
        /// <param name="dbs">The DBS.</param>
        protected virtual void OnBeforeCopyItems(SupportRequest tbi, DocumentBase sbi, IEnumerable<long> salesDocumentItemIds, SupportRequestConversionParameters parameters, DBScript dbs)
        {

        }

        /// <summary>
        /// Copies the document items.
        /// can be overriden by downstream projects
        /// </summary>
        /// <param name="tbi">The TBI.</param>
        /// <param name="sbi">The sbi.</param>
        /// <param name="salesDocumentItemIds">The sales document item ids.</param>
        /// <param name="parameters">The parameters.</param>
        /// <param name="dbs">The DBS.</param>
        protected virtual void CopyDocumentItems(SupportRequest tbi, DocumentBase sbi, IEnumerable<long> salesDocumentItemIds, SupportRequestConversionParameters parameters, DBScript dbs)
        {
            // Each source line is closed even if copying it throws.
            foreach (var itemId in salesDocumentItemIds)
            {
                BusinessItem sourceLine = null;
                try
                {
                    sourceLine = sbi.OpenItem(itemId);
                    CopyDocumentItem(sbi, tbi, sourceLine, parameters, dbs);
                }
                finally
                {
                    BusinessItem.CloseItemIfOpen(sourceLine);
                }
            }
        }

        /// <summary>
        /// Called when [after copy items].
        /// can be overriden by downstream projects
        /// </summary>
        /// <param name="tbi">The TBI.</param>
        /// <param name="sbi">The sbi.</param>
        /// <param name="salesDocumentItemIds">The sales document item ids.</param>
        /// <param name="parameters">The parameters.</param>
        /// <param name="dbs">The DBS.</param>
        protected virtual void OnAfterCopyItems(SupportRequest tbi, DocumentBase sbi, IEnumerable<long> salesDocumentItemIds, SupportRequestConversionParameters parameters, DBScript dbs)
        {
        }

        /// <summary>
        /// Copies the document item.
        /// can be overriden by downstream projects
        /// </summary>
        /// <param name="sbi">The sbi.</param>
        /// <param name="tbi">The TBI.</param>
        /// <param name="sourceLine">The source line.</param>
        /// <param name="parameters">The parameters.</param>
        /// <param name="dbs">The DBS.</param>
        protected virtual void CopyDocumentItem(DocumentBase sbi, SupportRequest tbi, BusinessItem sourceLine, SupportRequestConversionParameters parameters, DBScript dbs)
        {
            // The new line is created at the source line's node order, so it keeps the same
            // position.
            var targetLine = tbi.CreateProductItemToDbscript(dbs, Convert.ToDouble(sourceLine.Properties["SalesDocumentItem_NodeOrder"].Value));
            var copyableProperties = new[]
                {
                    "SalesDocumentItem_Product_ID",
                    "SalesDocumentItem_ProductVariant_ID",
                    "SalesDocumentItem_Quantity",
                    "SalesDocumentItem_Prize",
                    "SalesDocumentItem_RequiresDelivery",
                    "SalesDocumentItem_Priority_Dimension_ID",
                    "SalesDocumentItem_Flag_Dimension_ID",
                    "SalesDocumentItem_NodeOrder",
                    "SalesDocumentItem_NodeNumber",
                    "SalesDocumentItem_Taxcode_ID",
                    "SalesDocumentItem_FinancialAccount_ID",
                    "SalesDocumentItem_BusinessUnit_Dimension_ID",
                    "SalesDocumentItem_CostUnit_ID",
                    "SalesDocumentItem_ProfitCenter_Dimension_ID",
                    "SalesDocumentItem_IncludeInSum",
                    "SalesDocumentItem_IsOption",
                    "SalesDocumentItem_DiscountPercent",
                    "SalesDocumentItem_Discount",
                    "SalesDocumentItem_Description",
                    "SalesDocumentItem_Name",
                    "SalesDocumentItem_Name2"
                };

            foreach (var prop in copyableProperties)
            {
                targetLine.Properties[prop].Value = sourceLine.Properties[prop].Value;
            }
            // The hook runs after the fixed properties are copied and before the line is saved, so
            // it can override them.
            OnItemCreated(tbi, sbi, sourceLine, targetLine);
            targetLine.SaveAndCloseToDBScript(dbs);
        }

        /// <summary>
        /// Called when [item created].
        /// can be overriden by downstream projects
        /// </summary>
        /// <param name="tbi">The TBI.</param>
        /// <param name="sbi">The sbi.</param>
        /// <param name="sourceLine">The source line.</param>
        /// <param name="targetLine">The target line.</param>
        protected virtual void OnItemCreated(SupportRequest tbi, DocumentBase sbi, BusinessItem sourceLine, BusinessItem targetLine) { }
    }
}
