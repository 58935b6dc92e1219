/*
 * Updates the exchange rates on a creditor document. It opens the document for write and sets only
 * the rates the command supplies, then saves with SaveAndClose and releases the item in a finally
 * block.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite.Financials.Creditors;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
	public class SetCreditorDocumentExchangeRateCommandHandler : CommandHandlerBase<SetCreditorDocumentExchangeRateCommand>
	{
		public SetCreditorDocumentExchangeRateCommandHandler(Portal portal) : base(portal)
		{
		}

		public override void Handle(SetCreditorDocumentExchangeRateCommand command, ProcessingContext context)
		{
			var document = (CreditorDocumentBase)Portal.OpenItem(command.DocumentId, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				// A rate equal to its type's default value counts as not supplied, so the stored
				// rate stays unchanged.
				if (command.InputCurrencyRate != default)
					document.Properties["PurchaseDocument_Input_CurrencyRate"].ManagedValue = command.InputCurrencyRate;
				if (command.BankAccountCurrencyRate != default)
					document.AssignBankAccountCurrencyRate(command.BankAccountCurrencyRate);
				// The document is saved with SaveAndClose, not queued into context.DbScript as the
				// relation and status handlers do.
				document.SaveAndClose();
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(document);
			}
		}
	}
}
