using System;
using System.Collections.Generic;

namespace Nortavex.Business.Sales.SupportRequestConversion
{
    /// <summary>
    /// What a support request is made from: the sales document's header data and its chosen lines.
    /// </summary>
    public class SupportRequestSourceDocumentData
    {
        public Int64 CompanySiteId { get; set; }
        public string Subject { get; set; }
        public Int64 Number { get; set; }
        public string BusinessObjectName { get; set; }
        public List<SupportRequestSourceDocumentItemData> Items { get; set; } = new List<SupportRequestSourceDocumentItemData>();
    }
}
