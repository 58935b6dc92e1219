/*
 * Init registers three disposition view implementations with ContainerFactory against their
 * interfaces, so other code can resolve them by interface. Dispose does nothing.
 */
using OblaTec.BW2Browser;
using Nortavex.Controls.ResourceDisposition;
using Nortavex.Controls.ResourceDisposition.RentalObject;
using Nortavex.Controls.ResourceDisposition.ServiceOrder;

namespace Nortavex.Controls
{
    public class Startup : IStartup
    {
        public void Init()
        {
            // The generic view is registered for the base ResourceInfo and AppointmentInfo types.
            ContainerFactory.Register<ResourceDispositionView<ResourceInfo, AppointmentInfo>,
                IResourceDispositionView<ResourceInfo, AppointmentInfo>>();

            ContainerFactory.Register<ServiceOrderDispositionView,
                IServiceOrderDispositionView>();

            ContainerFactory.Register<RentalObjectDispositionView,
                IRentalObjectDispositionView>();
        }
        public void Dispose()
        {
        }
    }
}
