/*
 * Plain data carrier: string fields for a mail's subject, sender, Cc and body, plus long values
 * for priority and nine account attributes, with no logic or validation.
 */
namespace Nortavex.Business.EmailRules
{
    public class EmailRuleItem
    {
        public string Subject { get; set; }
        public string Sender { get; set; }
        public string Cc { get; set; }
        public long Priority { get; set; }
        public string Body { get; set; }

        public long AccountCustomerStatus { get; set; }
        public long AccountSupplierStatus { get; set; }
        public long AccountLanguage { get; set; }
        public long AccountArea { get; set; }
        public long AccountSalesResponsible { get; set; }
        public long AccountServiceResponsible { get; set; }
        public long AccountPurchaseResponsible { get; set; }
        public long AccountPurchaseServiceResponsible { get; set; }
        public long AccountDiscountGroup { get; set; }
    }
}
