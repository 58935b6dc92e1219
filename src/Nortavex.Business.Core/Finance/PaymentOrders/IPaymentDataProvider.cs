/*
 * Returns a PaymentInstructionDocument for a string id and a dictionary of PaymentDocumentInfo
 * with long keys.
 */
using System.Collections.Generic;
using Nortavex.Business.Finance.Messages;

namespace Nortavex.Business.Finance.PaymentOrders
{
    public interface IPaymentDataProvider
    {
        PaymentInstructionDocument GetData(string uniqId, Dictionary<long, PaymentDocumentInfo> documentIds);
    }
}
