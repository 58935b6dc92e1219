using System.Collections.Generic;

namespace Nortavex.Common.Payments.CustomerCreditTransferInitiation
{
    /// <summary>
    /// One payment message: its unique id, the sender and the payments it carries.
    /// </summary>
    public class PaymentInfo
    {
        /// <summary>
        /// Message id (MsgId) of the payment file, at most 35 characters are written.
        /// </summary>
        public string MessageUniqueId { get; set; }

        /// <summary>
        /// Name of the initiating party.
        /// </summary>
        public string SenderName { get; set; }

        public List<PaymentItemInfo> Items { get; set; } = new List<PaymentItemInfo>();

        public int Count => Items.Count;
    }
}
