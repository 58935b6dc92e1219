using OblaTec.BW2Browser.Transport;

namespace Nortavex.CPortalIntegration
{
    /// <summary>
    /// Registers the one connection to the customer portal that the document services resolve.
    /// It is built on first use, from the settings the login has filled in by then.
    /// </summary>
    public class Startup : IStartup
    {
        public void Dispose()
        {
        }

        public void Init()
        {
            ContainerFactory.RegisterInstance<ICPortalConnection>(
                context => new CPortalConnection(context.GetItem<CPortalConnectionSettings>(), context.GetItem<ITimeService>()));
        }
    }
}
