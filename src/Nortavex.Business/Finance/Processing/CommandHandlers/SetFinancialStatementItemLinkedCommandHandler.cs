/*
 * Marks one financial statement item as Linked and saves it through context.DbScript, refusing
 * items that are already Linked.
 */
using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.BW2Client.Extensions;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
    public class SetFinancialStatementItemLinkedCommandHandler : CommandHandlerBase<SetFinancialStatementItemLinkedCommand>
    {
        public SetFinancialStatementItemLinkedCommandHandler (Portal portal)
            : base(portal)
        { }

        public override void Handle(SetFinancialStatementItemLinkedCommand command, ProcessingContext context)
        {
            // Declared before the try so the finally block can reach it even when OpenItem itself
            // throws.
            BusinessItem initialItem = null;

            try
            {
                initialItem = this.Portal.OpenItem(command.FinancialStatementItemId, BusinessItem.OpenStyle.OpenForWrite, null);

                var status = initialItem.Properties["FinancialStatementItem_Status"].ValueAsInt32;
                // Linking twice is an error rather than a no-op, so this handler moves an item to
                // Linked only once.
                if (status == (int)FinancialStatementItemStatus.Linked)
                {
                    throw new InvalidOperationException("FinancialStatementItem should not be in status" +
                                                        " [Linked] to be linked");
                }

                // The status is stored as the enum's integer value, matching how it is read and
                // compared above.
                initialItem.Properties["FinancialStatementItem_Status"].ManagedValue = (int)FinancialStatementItemStatus.Linked;
                initialItem.SaveAndCloseToDBScript(context.DbScript, false);
            }
            finally
            {
                BusinessItem.CloseItemIfOpen(initialItem);
            }
        }
    }
}
