/*
 * Blocks edits of a document that sits in a payment order in a blocking state. One SQL query is
 * built from the table prefix and document id, an OR group of the requested open-order and
 * confirmed-item conditions is appended, and any returned row raises a LocalizableException.
 */
using System;
using System.Linq;

using OblaTec.BW2Browser;

using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.PaymentOrders
{
    public static class PaymentOrderRelationUtils
    {
        public static void AssertNotIncludedInPaymentOrder(Portal portal, string prefix, long documentId, bool checkOpenPaymentOrders, bool checkConfirmedPaymentOrders = true)
        {
            // With both flags off the OR group would hold only 1=0 and never match, so the call is
            // rejected.
            if (!checkOpenPaymentOrders && !checkConfirmedPaymentOrders)
            {
                throw new ArgumentException("At least one payment order type (open\\confirmed) should be selected to perform this check");
            }

            // The prefix is spliced into table and column names, so anything but letters and
            // digits is refused; a null prefix is formatted as empty text.
            if (prefix != null && !prefix.All(char.IsLetterOrDigit))
            {
                throw new ArgumentException("prefix");
            }
            
            // Find if document included in open payment order: join PaymentOrderItem table checking PO.Status <> Closed 
            var sql = string.Format(
                   "SELECT 1\r\n"
                 + "FROM terp{0}PaymentOrdersItems\r\n"
                 + "INNER JOIN terpPaymentOrders ON {1}PaymentOrderItem_PaymentOrder_ID=PaymentOrder_ID\r\n"
                 + "WHERE {2}PaymentOrderItem_{3}Document_ID = {4} AND\r\n"
                 + "( (1=0)", prefix, prefix, prefix, prefix, documentId);

            // Open case: item status Processing, Successful or Failed while the order's status
            // dimension differs from the closed status for this prefix, which must be purchase or
            // sales in any letter case.
            if(checkOpenPaymentOrders)
            {
                sql += string.Format(" OR ({0}PaymentOrderItem_Status IN ({1}) AND PaymentOrder_Status_Dimension_ID <> {2})", prefix, string.Join(", ", 
                    (int)PaymentOrderItemStatus.Processing, 
                    (int)PaymentOrderItemStatus.Successful, 
                    (int)PaymentOrderItemStatus.Failed),
                    GetDocumentClosedStatusId(prefix));
            }

            if (checkConfirmedPaymentOrders)
            {
                sql += string.Format(" OR ({0}PaymentOrderItem_Status = {1})", prefix, (int)PaymentOrderItemStatus.Confirmed);
            }
            
            // Closes the group opened after AND so the OR terms stay bound to the document id
            // condition.
            sql += ")";

            if (portal.GetTable(sql).RowCount > 0)
            {
                throw new LocalizableException("IncludedInPaymentOrderNotEditable", "This document included In open payment order");
            }
        }

        private static long GetDocumentClosedStatusId(string prefix)
        {
            switch (prefix.ToLowerInvariant())
            {
                case "purchase": return Constants.Purchase.Dimensions.DocumentStatusClosed.Id;
                case "sales": return Constants.Sales.Dimensions.DocumentStatusClosed.Id;
                default: throw new ArgumentException("prefix");
            }
        }
    }
}
