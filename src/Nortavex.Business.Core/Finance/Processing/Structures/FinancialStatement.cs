/*
 * Describes a financial statement by its unique id, status, message id, date and bank account id;
 * Id is read through UniqueId.
 */
using System;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing.Structures
{
    public class FinancialStatement
    {
        public ItemUniqueId UniqueId { get; set; }
        public long Id => UniqueId.Id;

        public FinancialStatementStatus Status { get; set; }
        public string MessageId { get; set; }

        public DateTime Date { get; set; }
        public long BankAccountId { get; set; }
    }
}
