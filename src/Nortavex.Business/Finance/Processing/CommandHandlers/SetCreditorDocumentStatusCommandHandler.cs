/*
 * Moves a document to in-process or released status through the document's own status methods. Any
 * other requested status is rejected with an ArgumentException.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite.Purchase.Documents;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using System;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
	public class SetCreditorDocumentStatusCommandHandler : CommandHandlerBase<SetCreditorDocumentStatusCommand>
	{
		public SetCreditorDocumentStatusCommandHandler(Portal portal) : base(portal)
		{
		}

		public override void Handle(SetCreditorDocumentStatusCommand command, ProcessingContext context)
		{
			// AcceptedByDebtor is refused before the document is opened, so no item is opened for
			// that request.
			if (command.Status == DocumentEditStatus.AcceptedByDebtor)
			{
				throw new ArgumentException("Status");
			}

			var document = Portal.OpenItem(command.DocumentId, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				// The opened item must be a DocumentBase. Any other type is rejected, and the
				// finally block still closes it.
				if (!(document is DocumentBase salesDocument))
					throw new ArgumentException("DocumentId");

				if (command.Status == DocumentEditStatus.InProcess)
				{
					salesDocument.SetStatusInProcess();
				}
				else if (command.Status == DocumentEditStatus.Released)
				{
					salesDocument.SetStatusReleased();
				}
				else
				{
					throw new ArgumentException("Status");
				}
			}
			finally
			{
				BusinessItem.CloseItemIfOpen(document);
			}
		}
	}
}
