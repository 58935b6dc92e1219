/*
 * Pairs declaration XML text with the date its reporting period runs until, both fixed at
 * construction.
 */
using System;

namespace Nortavex.Business.Finance.VatDeclaration
{
    public partial class ElectronicVatDeclaration
    {
        public string XmlData { get; }
        public DateTime ReportingTill { get; }

        public ElectronicVatDeclaration(string xmlData, DateTime reportingTill)
        {
            this.XmlData = xmlData;
            this.ReportingTill = reportingTill;
        }
    }
}
