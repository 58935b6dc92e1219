/*
 * Previews versioned sales contracts, showing the amount of each contract's current version
 * instead of the document's own total. InitViewColumns points the Amount column at an aliased
 * field, and GetSQL supplies that field through a left join on the contract's versions. The other
 * selected fields, and the where clause, match the base query.
 */
using Nortavex.Controls.Preview.Activity;
using Nortavex.Previews.Models;
using Nortavex.Previews.Previewer;
using Nortavex.Previews.Previewer.ListOfItems.Grid;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Preview.Sales
{
    public class SalesVersionedContractsPreviewer : SalesBasePreviewer
    {
        public SalesVersionedContractsPreviewer(IGridWidget widget, IGridPreviewer gridPreviewer, ITemplatePreviewer templatePreviewer)
            : base(widget, gridPreviewer, templatePreviewer)
        {

        }

        protected override string WidgetUserSettingsKey { get { return "SalesVersionedContractsWidgetUserSettingsKey"; } }

        protected override Constants.Info ObjectInfo
        {
            get { return Constants.Sales.Objects.VersionedContract; }
        }

        protected override void InitViewColumns(List<ViewColumnInfo> columns)
        {
            // Finds the column by its caption key instead of its field name and repoints it to the
            // joined amount. It must run before the grid reads the columns, which GetGridInfo
            // ensures by calling it first.
            columns.FirstOrDefault(column => column.CaptionKey == "Amount").FieldName = "VersionedContract_AmountTotal";
        }

        /// <summary>
        /// The subquery keeps versions of the ContractVersion type that have no end date or end
        /// today or later. It numbers them per parent contract by end date, counting a missing end
        /// date as 100 years ahead, and joins only row 1. For example, versions that ended
        /// yesterday, end in 30 days, or never end give the 30-day one. Because the join is a left
        /// join, a contract with no current version still appears, with a null amount.
        /// </summary>
        protected override CustomSQLInfo GetSQL()
        {

            IEnumerable<long> fromIds =
               ObjectInfo is Constants.BusinessObjectGroupInfo
                   ? (ObjectInfo as Constants.BusinessObjectGroupInfo).MemberIds
                   : new long[] { ObjectInfo.Id };



            return new CustomSQLInfo
            {
                SelectSQLSection =  @"
SELECT TOP (@TopItemCount)
      [SalesDocument_ID]
    , [SalesDocument_BOID]
    , [SalesDocument_Priority_Dimension_ID]
    , [SalesDocument_Flag_Dimension_ID]
    , [SalesDocument_Number]
    , [SalesDocument_Date]
    , [SalesDocument_AccountContact_ID]
    , [SalesDocument_Subject]
    , [SalesDocument_Personnel_ID]
    , [SalesDocument_Currency_ID]
    , [VersionedContract_AmountTotal]
    , [SalesDocument_Edit_Status_Dimension_ID]
    , [SalesDocument_Invoice_Status_Dimension_ID]
    , [SalesDocument_Delivery_Status_Dimension_ID]
    , [SalesDocument_Project_ID]",
                FromSQLSection = string.Format(@"
FROM dbo.terpSalesDocuments
LEFT JOIN (
  SELECT tVersions.SalesDocument_Abo_SalesDocument_ID AS VersionedContract_ID
  , tVersions.SalesDocument_AmountTotal AS VersionedContract_AmountTotal
  , ROW_NUMBER() OVER (PARTITION BY tVersions.SalesDocument_Abo_SalesDocument_ID 
ORDER BY COALESCE(tVersions.SalesDocument_DateEnd, DATEADD(YEAR, 100, GETDATE()))) AS VersionedContract_RowNumber
FROM terpSalesDocuments tVersions
WHERE tVersions.SalesDocument_BOID = {0}
AND (tVersions.SalesDocument_DateEnd IS NULL OR tVersions.SalesDocument_DateEnd >= CONVERT(date, GETDATE()))
) vContractVersions ON vContractVersions.VersionedContract_ID = SalesDocument_ID AND VersionedContract_RowNumber = 1", Constants.Sales.Objects.ContractVersion.Id),
                WhereSQLSection = string.Format(@"
WHERE 
	SalesDocument_BOID IN ({0})
    AND SalesDocument_Edit_Status_Dimension_ID <> {1}
    AND ([{{SQLTemplate.SalesDocuments.WhereCompanyAllowSales}}])
	AND {2}", string.Join(", ", fromIds), Constants.Sales.Dimensions.EditStatusDeleted.Id, Layout.LinkCondition)
    };

        }
    }
}
