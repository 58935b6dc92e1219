/*
 * Plain field holder for loaded VAT data: company name, UID and category, previous and current
 * reporting end dates, declaration id and amounts per tax code.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.Finance.VatDeclaration
{
    class VatDeclarationData
    {
        public string CompanyName;
        public string CompanyUid;
        public VatCategory CompanyUidCategory;
        public DateTime PreviousReportingTill;
        public DateTime ReportingTill;
        public string VatDeclarationUniqueId;
        public IEnumerable<TaxCodeData> VatAmounts;
    }
}
