using System;

namespace Nortavex.Business.Finance.VatDeclaration
{
    /// <summary>
    /// Generates VAT declarations
    /// </summary>
    public interface IVatDeclarationGenerator
    {
        /// <summary>
        /// Calculating the VAT declaration for the subject
        /// </summary>
        VatDeclarationModel GenerateModel(long companyId, DateTime startDate, DateTime endDate, bool includeProvisionalFinancialDocuments);

        /// <summary>
        /// Calculating the VAT declaration for a previously generated VAT accounting object
        /// </summary>
        VatDeclarationModel GenerateModel(long vatAccountingId);

        /// <summary>
        /// Produces the eCH-0217 XML object for an existing VAT accounting record.
        /// </summary>
        ElectronicVatDeclaration GenerateXmlData(long vatAccountingId);
    }
}
