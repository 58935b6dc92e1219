/*
 * Attaches one open financial statement batch item to a related financial statement. It opens the
 * item for writing and checks three things in order. The stored message id must match the
 * command's id. The item must not already be linked to a statement. Its status must be Open. Any
 * failed check throws InvalidOperationException before the save is added to context.DbScript, and
 * the finally block closes the item in every case. The new item status depends on the related
 * statement's status: InProcessing gives Linked, and any other status gives ReferenceFound.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using System;
using Nortavex.Business.Finance.Processing.Commands;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class LinkFinancialStatementBatchItemCommandHandler : CommandHandlerBase<LinkFinancialStatementBatchItemCommand>
    {
        public LinkFinancialStatementBatchItemCommandHandler(Portal portal) : base(portal)
        {
        }

        public override void Handle(LinkFinancialStatementBatchItemCommand command, ProcessingContext context)
        {
            var biStatementItem = Portal.OpenItem(command.FinancialStatementItemId, 
                                    Constants.Finance.Objects.FinancialStatementBatchItem.Id, BusinessItem.OpenStyle.OpenForWrite);
            try
            {

                var messageId = biStatementItem.Properties["FinancialStatementItem_Related_MessageId"].ValueAsString;
                // This uses string.Compare, so two null message ids count as equal, while null
                // against a non-null id throws.
                if(string.Compare(messageId, command.FinancialStatementMessageId) != 0)
                {
                    throw new InvalidOperationException($"Financial statement item [{biStatementItem.ID}] has message id [{messageId}]" +
                                                                        $" Expected [{command.FinancialStatementMessageId}]");
                }

                var biRelatedFinancialStatementId = biStatementItem.Properties["FinancialStatementItem_Related_FinancialStatement_ID"];
                // A non-empty related statement id means the item was already linked, and
                // relinking it is refused.
                if(!biRelatedFinancialStatementId.IsEmpty)
                {
                    throw new InvalidOperationException($"Financial statement item [{biStatementItem.ID}] is already linked"
                                                                        + $" to financial statement [{biRelatedFinancialStatementId.ValueAsInt64}]");
                }

                // Assigned before the status check below. If that check throws, the change is
                // never saved, because the save call comes later.
                biRelatedFinancialStatementId.ManagedValue = command.RelatedFinancialStatementId;

                var biStatus = biStatementItem.Properties["FinancialStatementItem_Status"];
                if(biStatus.ValueAsInt32 != (int)Business.Finance.Processing.FinancialStatementItemStatus.Open)
                {
                    throw new InvalidOperationException($"Financial statement item [{biStatementItem.ID}] has a wrong status."+
                                                                        $" Expected [{Business.Finance.Processing.FinancialStatementItemStatus.Open}]");
                }
            
                // Only InProcessing yields Linked. Every other related statement status, including
                // any value added later, yields ReferenceFound.
                biStatus.ManagedValue = command.RelatedFinancialStatementStatus 
                                            == Business.Finance.Processing.FinancialStatementStatus.InProcessing ? Business.Finance.Processing.FinancialStatementItemStatus.Linked 
                                            : Business.Finance.Processing.FinancialStatementItemStatus.ReferenceFound;
                
                biStatementItem.SaveAndCloseToDBScript(context.DbScript);
            }
            finally
            {
                // Covers the early throws above, so the item is closed whenever it is still open.
                BusinessItem.CloseItemIfOpen(biStatementItem);
            }
        }
    }
}
