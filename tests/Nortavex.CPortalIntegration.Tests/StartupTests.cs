/*
 * Checks that Startup.Init registers a portal connection that reports itself as unconfigured when
 * the settings have no BaseUrl. It also checks that the data-provider factory then returns no
 * provider for the document grid or the document form.
 */
using System;
using OblaTec.BW2Browser.Transport;
using Xunit;

namespace Nortavex.CPortalIntegration.Tests
{
    public class StartupTests
    {
        [Fact]
        public void ConnectionWithoutBaseUrlIsNotConfigured()
        {
            // Settings and a time service are registered first, because Init's registrations rely
            // on them being in the container.
            ContainerFactory.RegisterInstance<CPortalConnectionSettings>(x => new CPortalConnectionSettings());
            ContainerFactory.RegisterInstance<ITimeService>(x => new OblaTec.BW2Browser.Tools.TimeService());
            new Startup().Init();

            var connection = ContainerFactory.GetItem<ICPortalConnection>();

            Assert.False(connection.IsConfigured);
            // An unconfigured connection refuses to hand out a client rather than returning one.
            Assert.Throws<InvalidOperationException>(() => connection.Client);

            // Without a connection the grids and forms of documents get no portal data provider.
            var factory = new ControlDataProviderFactory(null, null);
            Assert.Null(factory.GetControlTableDataProvider(Business.Constants.DocumentManagement.Objects.Documents.Guid, "TreeGrid"));
            Assert.Null(factory.GetControlDataProvider(Business.Constants.DocumentManagement.Objects.Document.Guid, 1));
        }
    }
}
