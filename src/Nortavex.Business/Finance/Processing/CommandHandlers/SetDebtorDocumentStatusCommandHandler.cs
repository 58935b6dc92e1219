/*
 * Opens a document by id for writing and changes its edit status through the document's own status
 * methods, not the processing context's DB script. A status other than InProcess or Released, or
 * an item not derived from DocumentBase, ends in an ArgumentException.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BusinessSuite.Sales.Documents;
using Nortavex.Business.Finance.Processing.Commands;
using Nortavex.Business.Finance.Processing.Structures;
using System;

namespace Nortavex.Business.Finance.Processing.CommandHandlers
{
	public class SetDebtorDocumentStatusCommandHandler : CommandHandlerBase<SetDebtorDocumentStatusCommand>
	{
		public SetDebtorDocumentStatusCommandHandler(Portal portal) : base(portal)
		{
		}

		public override void Handle(SetDebtorDocumentStatusCommand command, ProcessingContext context)
		{
			// AcceptedByDebtor cannot be requested directly; Released is what maps to it below.
			if (command.Status == DocumentEditStatus.AcceptedByDebtor)
			{
				throw new ArgumentException("Status");
			}

			var document = Portal.OpenItem(command.DocumentId, BusinessItem.OpenStyle.OpenForWrite);
			try
			{
				// This type check runs inside the try, so a rejected item still reaches the
				// finally block that closes it.
				if (!(document is DocumentBase salesDocument))
					throw new ArgumentException("DocumentId");

				if (command.Status == DocumentEditStatus.InProcess)
				{
					// InProcess maps to SetStatusChanged and Released to
					// SetStatusAcceptedByDebtor.
					salesDocument.SetStatusChanged();
				}
				else if (command.Status == DocumentEditStatus.Released)
				{
					salesDocument.SetStatusAcceptedByDebtor();
				}
				else
				{
					throw new ArgumentException("Status");
				}
			}
			finally
			{
				// This runs on success and on every throw after the open.
				BusinessItem.CloseItemIfOpen(document);
			}
		}
	}
}
