using System.Collections.Generic;

namespace Nortavex.Business.Finance.Messages
{
    /// <summary>
    /// The data of one payment order message, as the payment data provider gathers it: one line
    /// per payment.
    /// </summary>
    public class PaymentInstructionDocument
    {
        private readonly List<PaymentInstructionLine> lines = new List<PaymentInstructionLine>();

        public string MessageUniqueId { get; set; }

        /// <summary>
        /// Payment orders already filed for the same bank account and first payment date (part of
        /// the EZAG file name).
        /// </summary>
        public int EzagOrderCount { get; set; }

        public IReadOnlyList<PaymentInstructionLine> Lines => lines;

        /// <summary>
        /// Adds a new, empty line to the document and returns it.
        /// </summary>
        public PaymentInstructionLine CreateLine()
        {
            var line = new PaymentInstructionLine();
            lines.Add(line);
            return line;
        }
    }
}
