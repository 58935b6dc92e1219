/*
 * Creates a task from a document, using the task object guid as the key. Only the document
 * constructor supplies what Execute needs.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CreateTaskCommand : CreateCommandBase
	{
		public CreateTaskCommand( DocumentOperations operations )
			: base( Activities.Objects.Task.Guid, "BusinessObject_d0021790-25e9-4648-9ec2-884273394b9c", "clbtaskstask", operations )
		{
		}

		public CreateTaskCommand( DocumentModel document )
			: base( Activities.Objects.Task.Guid, "BusinessObject_d0021790-25e9-4648-9ec2-884273394b9c", "clbtaskstask", document )
		{
		}
	}
}
