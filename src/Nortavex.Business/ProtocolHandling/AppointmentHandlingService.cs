/*
 * Turns an incoming ical pickup file into an appointment import. EMailIntegration reads the file
 * and returns the paths it holds. When there is at least one path, the appointment import wizard
 * opens on the first one.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions.ProtocolHandling;
using Nortavex.Controls.Calendar;
using Nortavex.Utils;

namespace Nortavex.Business.ProtocolHandling
{
    internal class AppointmentHandlingService : FilePickupProtocolHandlingService, IAppointmentHandlingService
    {
        public AppointmentHandlingService(Portal portal)
            : base(portal)
        {
        }

        protected override bool IsClearOnStart => true;

        protected override string FileExtension => "ical";

        protected override void PickupFile(IApplicationContext context, string fileName)
        {
            var path = EMailIntegration.ReadPickupFile(fileName);

            // With no paths there is nothing to import, so the wizard is not created.
            if (path.IsEmpty())
            {
                return;
            }

            var wizard = (IImportWizard)Portal.CreateItem(Constants.Activities.Objects.ImportAppointmentsWizard.Guid, false);
            // Only the first path is handed to the wizard. Any further paths are ignored.
            wizard.FilePath = path[0];
            wizard.Show();
        }
    }
}
