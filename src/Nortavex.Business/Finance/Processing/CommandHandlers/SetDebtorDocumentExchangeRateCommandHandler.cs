/*
 * Debtor counterpart of the creditor exchange-rate handler. It opens the document for write,
 * writes the input rate to the sales property and the bank-account rate through
 * AssignBankAccountCurrencyRate, each only when it is non-default, then saves and closes the
 * document.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite.Financials.Debtors;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
	public class SetDebtorDocumentExchangeRateCommandHandler : CommandHandlerBase<SetDebtorDocumentExchangeRateCommand>
	{
		public SetDebtorDocumentExchangeRateCommandHandler(Portal portal) : base(portal)
		{
		}

		public override void Handle(SetDebtorDocumentExchangeRateCommand command, ProcessingContext context)
		{
			var document = (DebtorDocumentBase)Portal.OpenItem(command.DocumentId, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				// A default-valued rate is treated as not supplied.
				if (command.InputCurrencyRate != default)
					document.Properties["SalesDocument_Input_CurrencyRate"].ManagedValue = command.InputCurrencyRate;
				if (command.BankAccountCurrencyRate != default)
					document.AssignBankAccountCurrencyRate(command.BankAccountCurrencyRate);
				document.SaveAndClose();
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(document);
			}
		}
	}
}
