/*
 * Creates an appointment from a document. The appointment object guid serves as the command key,
 * which the create base passes on as the action key.
 */
using static Nortavex.Business.Constants;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class CreateAppointmentCommand : CreateCommandBase
	{
		public CreateAppointmentCommand( DocumentOperations operations )
			: base( Activities.Objects.Appointment.Guid, "Appointment", "clbappointment", operations )
		{
		}

		public CreateAppointmentCommand( DocumentModel document )
			: base( Activities.Objects.Appointment.Guid, "Appointment", "clbappointment", document )
		{
		}
	}
}
