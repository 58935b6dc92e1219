/*
 * Holds the outcome of importing one message as a financial statement. The Success and Fail
 * factories each fill a matching set of fields: a success carries the created statement's id and
 * no text, and a failure carries an empty id plus the failure text.
 */
using OblaTec.BW2Browser;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Finance.Processing
{
    public class FinancialStatementImportResult
    {
        public FinancialStatementImportStatus Status { get; private set; }
        public ItemUniqueId StatementUniqueId { get; private set; }
        public string MessageId { get; private set; }
        public string Text { get; private set; }

        public static FinancialStatementImportResult Success(string messageId, ItemUniqueId uniqueId)
        {
            return new FinancialStatementImportResult()
            {
                Status = FinancialStatementImportStatus.Success,
                StatementUniqueId = uniqueId,
                MessageId = messageId,
            };
        }

        /// <summary>
        /// The id is set to ItemUniqueId.Empty so that readers of a failed result still get a value
        /// that clearly refers to no statement.
        /// </summary>
        public static FinancialStatementImportResult Fail(string messageId, string text)
        {
            return new FinancialStatementImportResult()
            {
                Status = FinancialStatementImportStatus.Fail,
                StatementUniqueId = ItemUniqueId.Empty,
                MessageId = messageId,
                Text = text,
            };
        }
    }
}
