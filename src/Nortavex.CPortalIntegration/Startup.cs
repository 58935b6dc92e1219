using OblaTec.BW2Browser.Transport;

namespace Nortavex.CPortalIntegration
{
    /// <summary>
    /// Registers the one connection to the customer portal that the document services resolve.
    /// It is built on first use, from the settings the login has filled in by then. Also registers
    /// the document file service the commands resolve, and the data provider factory through which
    /// the client's grids, actions and forms reach the portal's documents (it hands out none while
    /// the connection is not configured).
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
            ContainerFactory.Register<DocumentManagement.Services.FileService>();
            ContainerFactory.Register<ControlDataProviderFactory, OblaTec.BW2Browser.IControlDataProviderFactory>();
        }
    }
}
