/*
 * Clears a creditor's documents against each other: the base class turns the command into clearing
 * parameters, and a clearing service fetched from the container does the work, without using the
 * processing context.
 */
using OblaTec.BW2Browser;
using Nortavex.Business.Finance.Clearing;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
	/// <summary>
	/// Clear purchase documents
	/// </summary>
	public class ClearBalancedCreditorDocumentsCommandHandler : ClearCreditorDocumentsCommandHandler<ClearCreditorDocumentsCommand>
	{
		public ClearBalancedCreditorDocumentsCommandHandler(Portal portal) : base(portal)
		{
		}

		public override void Handle(ClearCreditorDocumentsCommand command, ProcessingContext context)
		{
			var parameters = CreateClearingParameters(command);
			var clearingService = ContainerFactory.GetItem<ICreditorClearingService>();
			clearingService.ClearDocuments(parameters);
		}
	}
}
