using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Autofac;
using Xunit;

namespace Nortavex.PrimeUpdate.Tests
{
    public class PortalConfigurationProviderTests
    {
        private const string PortalsXml = @"<?xml version=""1.0"" encoding=""utf-8""?>
<Configuration>
  <Portals>
    <Portal>
      <Guid>0f8fad5b-d9cb-469f-a165-70867728950e</Guid>
      <DisplayName>Demo portal</DisplayName>
      <ConnectionURL>http://127.0.0.1/prime</ConnectionURL>
      <UpdateURL>http://127.0.0.1/prime</UpdateURL>
      <Version>5.2.0.0</Version>
    </Portal>
  </Portals>
</Configuration>";

        [Fact]
        public async Task WithoutTheServiceThePortalsXmlDownloadIsRead()
        {
            using (var folder = new TestFolder())
            using (var server = new LocalHttpServer(new Dictionary<string, string> { ["/prime/download/Portals.xml"] = PortalsXml }))
            {
                var builder = new ContainerBuilder();
                builder.RegisterUpdateContext(new PortalConnectionInfo { Url = server.BaseUrl + "prime" });
                var provider = builder.Build().Resolve<IPortalConfigurationProvider>();

                var configuration = await provider.GetPortalConfiguration(server.BaseUrl + "prime/");

                var portal = Assert.Single(configuration.Portals.Items);
                Assert.Equal(new Guid("0f8fad5b-d9cb-469f-a165-70867728950e"), portal.Guid);
                Assert.Equal("Demo portal", portal.DisplayName);
                Assert.Equal("5.2.0.0", portal.Version);
                Assert.Equal(PortalsXml, File.ReadAllText(folder.Combine("Portals.xml")));
            }
        }
    }
}
