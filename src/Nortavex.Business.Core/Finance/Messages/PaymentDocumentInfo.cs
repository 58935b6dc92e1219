using System;

namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// What a payment order pays for one document: when and how much.
    /// </summary>
    public class PaymentDocumentInfo
    {
        public DateTime PaymentDate { get; set; }
        public decimal PaymentAmount { get; set; }
    }
}
