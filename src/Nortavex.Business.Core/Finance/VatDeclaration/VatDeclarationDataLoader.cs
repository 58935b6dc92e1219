/*
 * Reads a company and its posted tax amounts from the database into a VatDeclarationData, either
 * for a date range or for one VAT statement transfer. Both LoadData overloads run two statements
 * in a single call: one for company or period details, and the shared item query with its own
 * WHERE and GROUP BY. Both then map the second table through GetTaxAmounts. Company VAT numbers
 * are parsed into a digit-only UID and a category, and any unusable input ends in an exception
 * rather than partial data.
 */
namespace Nortavex.Business.Finance.VatDeclaration
{
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Text.RegularExpressions;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Microsoft.VisualBasic;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Helpers;
using Nortavex.Utils;
using Constants = Nortavex.Business.Constants;


internal class VatDeclarationDataLoader
{
    /// <summary>
    /// This has no WHERE or GROUP BY; each caller appends both. The base amount is the
    /// company-currency item amount, negated once for each of three conditions: a negative tax
    /// percent, a negative account sign, and a negative custom money value on the tax account's
    /// type. Two negatives cancel, so -1 * -1 * 1 keeps the amount positive. The calculated amount
    /// sums the VAT items linked to each item in the same document through the LEFT JOIN.
    /// </summary>
    private static readonly string SelectFinancialDocumentItemSql =
        $@"SELECT 
SUM(fDocItem.FinancialDocumentItem_AmountCC *
(CASE WHEN taxCode.Taxcode_Percent<0 THEN -1 ELSE 1 END) *
(CASE WHEN fDocItem.FinancialDocumentItem_FinancialAccountSign<0 THEN -1 ELSE 1 END) *
(CASE WHEN taxAccountType.Dimension_CustomMoney01 < 0 THEN - 1 ELSE 1 END)) As Taxcode_BaseAmount,
SUM(fDocItemMWST.FinancialDocumentItem_AmountCC) As Taxcode_AmountCalculated,
taxCode.Taxcode_TaxType_Dimension_ID,
taxCode.Taxcode_Code, 
taxCode.Taxcode_ID, 
taxCode.Taxcode_Percent,
taxCode.Taxcode_VatCode,
taxCode.Taxcode_AcquisitionTax_Percent,
taxCode.Taxcode_IsInclusive,
taxCode.Taxcode_TaxOnly,
fDoc.FinancialDocument_Status_Dimension_ID
FROM terpFinancialDocuments AS fDoc
INNER JOIN terpFinancialDocumentsItems AS fDocItem ON fDoc.FinancialDocument_ID = fDocItem.FinancialDocumentItem_FinancialDocument_ID
 AND fDocItem.FinancialDocumentItem_BOID = {Constants.Finance.Objects.AccountingEntry.Id}
LEFT JOIN terpFinancialDocumentsItems AS fDocItemMWST ON fDocItem.FinancialDocumentItem_ID = fDocItemMWST.FinancialDocumentItem_Related_FinancialDocumentItem_ID
 AND fDoc.FinancialDocument_ID = fDocItemMWST.FinancialDocumentItem_FinancialDocument_ID
 AND fDocItemMWST.FinancialDocumentItem_BOID = {Constants.Finance.Objects.AccountingEntryVat.Id}
INNER JOIN terpFinancialAccounts AS fAccount ON fDocItem.FinancialDocumentItem_FinancialAccount_ID = fAccount.FinancialAccount_ID
INNER JOIN terpTaxcodes AS taxCode ON fDocItem.FinancialDocumentItem_Taxcode_ID = taxCode.Taxcode_ID
INNER JOIN terpFinancialAccounts AS taxAccount ON taxAccount.FinancialAccount_ID = taxCode.Taxcode_FinancialAccount_ID
INNER JOIN terpDimensions AS taxAccountType ON taxAccount.FinancialAccount_Type_Dimension_ID = taxAccountType.Dimension_ID";

    private readonly Portal portal;

    public VatDeclarationDataLoader(Portal portal)
    {
        this.portal = portal;
    }

    /// <summary>
    /// Both dates are cut to midnight and compared inclusively, so every document dated on endDate
    /// counts. Provisional documents are added by widening the IN list from 0 to 0 and 1. The
    /// reporting period comes straight from the arguments, and no unique id is set.
    /// </summary>
    public VatDeclarationData LoadData(
        long companyId,
        DateTime startDate,
        DateTime endDate,
        bool includeProvisionalFinancialDocuments)
    {
        startDate = startDate.Date;
        endDate = endDate.Date;

        var statements = new[]
        {
            string.Format(@"SELECT Company_VATNumber, Company_Name
FROM terpCompanies
WHERE Company_ID = {0}", companyId),
            SelectFinancialDocumentItemSql + string.Format(
                @"

WHERE fDoc.FinancialDocument_Date >= {0} AND fDoc.FinancialDocument_Date <= {1}
AND fDoc.FinancialDocument_Company_ID = {2}
AND fDoc.FinancialDocument_Provisional IN ({3})

GROUP BY taxCode.Taxcode_ID, taxCode.Taxcode_IsInclusive, taxCode.Taxcode_TaxType_Dimension_ID, taxCode.Taxcode_Code, taxCode.Taxcode_Percent, taxCode.Taxcode_VatCode, taxCode.Taxcode_AcquisitionTax_Percent, taxCode.Taxcode_IsInclusive, taxCode.Taxcode_TaxOnly, fDoc.FinancialDocument_Status_Dimension_ID",
                this.portal.DBHelper.GetTimeStamp(startDate, DateFormat.GeneralDate),
                this.portal.DBHelper.GetTimeStamp(endDate, DateFormat.GeneralDate),
                companyId,
                includeProvisionalFinancialDocuments ? "0, 1" : "0")
        };
        // The tables are read by position, so index 0 answers the first statement and index 1 the
        // second. The assertion is only checked in debug builds.
        Table[] tables = this.portal.GetTablesNoCacheUpdate(statements);
        Debug.Assert(tables.Length == 2, "Loads two tables.");

        const int companyTableIndex = 0;
        const int amountsTableIndex = 1;

        var companyTable = tables[companyTableIndex];
        // An unknown companyId yields no row here, and the load stops before the amounts are used.
        if (companyTable.RowCount != 1)
        {
            throw new ArgumentException("companyId");
        }

        // PreviousReportingTill is set to the day before startDate. For a startDate of 1 January
        // this gives 31 December, so GetReportingFrom in the calculator steps back to 1 January.
        return new VatDeclarationData
        {
            CompanyName = companyTable.GetValueAsString(0, "Company_Name"),
            PreviousReportingTill = startDate.AddDays(-1),
            ReportingTill = endDate,
            CompanyUid = this.ParseCompanyVatNumber(companyTable.GetValueAsString(0, "Company_VATNumber")),
            CompanyUidCategory = this.ParseCompanyVatCategory(companyTable.GetValueAsString(0, "Company_VATNumber")),
            VatDeclarationUniqueId = string.Empty,
            VatAmounts = GetTaxAmounts(tables[amountsTableIndex]),
        };
    }

    /// <summary>
    /// The id must be a transfer of the VAT statement object type. The period ends at that
    /// transfer's date and starts from the latest earlier VAT statement of the same company. The
    /// amounts are every item booked to this transfer, with no date or provisional filter.
    /// </summary>
    public VatDeclarationData LoadData(
        long vatAccountingId)
    {
        var statements = new[]
        {
            string.Format(
                @"WITH tSelectedVatCalculation AS (
SELECT FinancialTransfer_ID, FinancialTransfer_Date,  FinancialTransfer_Company_ID
FROM terpFinancialTransfers
WHERE FinancialTransfer_ID = {0}
AND FinancialTransfer_BOID = {1}
)
, tPreviousVatCalculation AS(
SELECT TOP 1 terpFinancialTransfers.FinancialTransfer_ID, terpFinancialTransfers.FinancialTransfer_Date
FROM terpFinancialTransfers
JOIN tSelectedVatCalculation ON 1 = 1
WHERE terpFinancialTransfers.FinancialTransfer_Date < tSelectedVatCalculation.FinancialTransfer_Date
AND terpFinancialTransfers.FinancialTransfer_BOID = {2}
AND terpFinancialTransfers.FinancialTransfer_Company_ID = tSelectedVatCalculation.FinancialTransfer_Company_ID
ORDER BY FinancialTransfer_Date DESC
)
SELECT FinancialTransfer_Company_ID, tSelectedVatCalculation.FinancialTransfer_Date AS ToDate, tPreviousVatCalculation.FinancialTransfer_Date AS FromDate
, Company_VATNumber, Company_Name
FROM tSelectedVatCalculation
LEFT JOIN tPreviousVatCalculation ON 1=1
LEFT JOIN terpCompanies ON FinancialTransfer_Company_ID = Company_ID",
                vatAccountingId,
                Constants.Finance.Objects.VATStatement.Id,
                Constants.Finance.Objects.VATStatement.Id),
            SelectFinancialDocumentItemSql + string.Format(
                @"
WHERE fDocItem.FinancialDocumentItem_FinancialTransfer_ID = {0}

GROUP BY taxCode.Taxcode_ID, taxCode.Taxcode_IsInclusive, taxCode.Taxcode_TaxType_Dimension_ID, taxCode.Taxcode_Code, taxCode.Taxcode_Percent, taxCode.Taxcode_VatCode, taxCode.Taxcode_AcquisitionTax_Percent, taxCode.Taxcode_IsInclusive, taxCode.Taxcode_TaxOnly, fDoc.FinancialDocument_Status_Dimension_ID
",
                vatAccountingId)
        };
        Table[] tables = this.portal.GetTablesNoCacheUpdate(statements);
        Debug.Assert(tables.Length == 2, "Loads two tables.");

        const int vatCalculationTableIndex = 0;
        const int amountsTableIndex = 1;
        var vatCalculationTable = tables[vatCalculationTableIndex];
        // Both LEFT JOINs keep exactly one row when the transfer exists, even with no earlier
        // statement or company match. Zero rows means the id is not a VAT statement transfer.
        if (vatCalculationTable.RowCount != 1)
        {
            throw new ArgumentException("vatAccountingId");
        }

        // FromDate is the previous statement's date and becomes PreviousReportingTill. The unique
        // id is derived from vatAccountingId through IdConversionHelper.
        return new VatDeclarationData
        {
            CompanyName = vatCalculationTable.GetValueAsString(0, "Company_Name"),
            PreviousReportingTill = vatCalculationTable.GetValueAsDateTime(0, "FromDate"),
            ReportingTill = vatCalculationTable.GetValueAsDateTime(0, "ToDate"),
            CompanyUid = this.ParseCompanyVatNumber(vatCalculationTable.GetValueAsString(0, "Company_VATNumber")),
            CompanyUidCategory = this.ParseCompanyVatCategory(vatCalculationTable.GetValueAsString(0, "Company_VATNumber")),
            VatDeclarationUniqueId = IdConversionHelper.DocumentIdToSwiftString(vatAccountingId),
            VatAmounts = GetTaxAmounts(tables[amountsTableIndex]),
        };
    }

    /// <summary>
    /// This maps each grouped row to one TaxCodeData. Document status is part of the GROUP BY, so
    /// one tax code can yield several rows, one per status.
    /// </summary>
    private IEnumerable<TaxCodeData> GetTaxAmounts(Table t)
    {
        var result = new List<TaxCodeData>();
        for (var x = 0; x < t.RowCount; ++x)
        {
            // A single row from a document that is not released aborts the whole load, so a
            // declaration is never built from part of the data.
            if (t.GetValueAsInt64(x, "FinancialDocument_Status_Dimension_ID") !=
                Constants.Finance.Dimensions.FinancialDocumentStatusReleased.Id)
            {
                throw new InvalidOperationException("InconsistentPostingDetectError");
            }

            var amount = new TaxCodeData
            {
                TaxcodeId = t.GetValueAsInt64(x, "Taxcode_ID"),
                TaxCode = t.GetValueAsString(x, "Taxcode_Code"),
                VatCode = t.GetValueAsInt32(x, "Taxcode_VatCode"),
                Percent = t.GetValueAsDecimal(x, "Taxcode_Percent"),
                TaxOnly = t.GetValueAsBoolean(x, "Taxcode_TaxOnly"),
                AcquisitionPercent = t.GetValueAsDecimal(x, "Taxcode_AcquisitionTax_Percent"),
                AmountBase = t.GetValueAsDecimal(x, "Taxcode_BaseAmount"),
                AmountCalculated = t.GetValueAsDecimal(x, "Taxcode_AmountCalculated"),
                IsInclusive = t.GetValueAsBoolean(x, "Taxcode_IsInclusive"),
            };
            result.Add(amount);
        }

        return result;
    }

    /// <summary>
    /// The null and empty check runs before Regex.Replace so that a missing number throws
    /// ArgumentException. A number with no digits also throws.
    /// </summary>
    private string ParseCompanyVatNumber(string vatNumber)
    {
        if (string.IsNullOrEmpty(vatNumber))
        {
            throw new ArgumentException("vatNumber");
        }

        // Every non-digit is removed, so a value such as "CHE-123.456.789 MWST" becomes
        // "123456789".
        var result = Regex.Replace(vatNumber, "[^0-9]", "");
        if (string.IsNullOrEmpty(result))
        {
            throw new ArgumentException("vatNumber");
        }

        return result;
    }

    /// <summary>
    /// The category comes from the first three characters, compared case-insensitively, so
    /// "che-..." gives Che. Anything shorter than three characters, or any other prefix, throws.
    /// Both parse methods read the same column, so a failure in either one aborts LoadData.
    /// </summary>
    private VatCategory ParseCompanyVatCategory(string vatNumber)
    {
        if (string.IsNullOrEmpty(vatNumber))
        {
            throw new ArgumentException("vatNumber");
        }

        if (vatNumber.Length < 3)
        {
            throw new ArgumentException("vatNumber");
        }

        var result = vatNumber.Substring(0, 3);

        if ("CHE".Equals(result, StringComparison.InvariantCultureIgnoreCase))
        {
            return VatCategory.Che;
        }

        if ("ADM".Equals(result, StringComparison.InvariantCultureIgnoreCase))
        {
            return VatCategory.Adm;
        }

        throw new ArgumentException("vatNumber");
    }
}
}
