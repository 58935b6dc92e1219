/*
 * Checks that the portal configuration provider fetches download/Portals.xml below a portal URL,
 * parses its Portal entries and keeps a copy named Portals.xml in the working directory. The first
 * test serves a fixed document from LocalHttpServer; the second starts the real portal server
 * executable from the repository's out folder on a free port and compares the saved copy with the
 * Portals.xml in that folder. Both register the update context with the portal URL and resolve the
 * provider from an Autofac container.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using Autofac;
using Xunit;

namespace Nortavex.PrimeUpdate.Tests
{
    public class PortalConfigurationProviderTests
    {
        /// <summary>
        /// Holds one portal whose Guid, DisplayName and Version are read back; the saved copy must
        /// match this text character for character.
        /// </summary>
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
                // The copy lands in TestFolder's path because TestFolder made that the working
                // directory.
                Assert.Equal(PortalsXml, File.ReadAllText(folder.Combine("Portals.xml")));
            }
        }

        /// <summary>
        /// The portal server of 018 (out/OblaTec.PelriVex.exe, on the database that
        /// src/OblaTec.PelriVex/run-server.sh starts) hands out the download/Portals.xml of its folder.
        /// </summary>
        [Fact]
        public async Task ThePortalServerHandsOutThePortalOfItsFolder()
        {
            // Walks up from the test assembly's folder to the first ancestor holding the server
            // project's source folder; if no ancestor has it, Parent ends as null and the loop
            // throws NullReferenceException.
            var root = new DirectoryInfo(Path.GetDirectoryName(typeof(PortalConfigurationProviderTests).Assembly.Location));
            while (!Directory.Exists(Path.Combine(root.FullName, "src", "OblaTec.PelriVex")))
            {
                root = root.Parent;
            }

            // An environment variable can supply the connection string; otherwise it defaults to
            // the socket file under the server project's .data folder.
            var connect = Environment.GetEnvironmentVariable("PELRIVEX_CONNECT");
            if (string.IsNullOrEmpty(connect))
            {
                connect = "Driver={MariaDB Unicode};Socket=" + Path.Combine(root.FullName, "src", "OblaTec.PelriVex", ".data", "mysqld.sock") + ";Database=pelrivex;User=root";
            }

            // The same free-port probe as LocalHttpServer; the port is released before the server
            // process binds it.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            const string portalGuid = "5e0b7c1a-3d64-4f0e-9a51-2c8f4d7e6b13";
            // The server runs under mono with the port, a fixed portal guid and the connection
            // string; that guid is later expected as the single portal's Guid.
            var start = new ProcessStartInfo("mono", $"\"{Path.Combine(root.FullName, "out", "OblaTec.PelriVex.exe")}\" --port={port} --portal={portalGuid} \"--connect={connect}\"")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            using (var folder = new TestFolder())
            using (var server = Process.Start(start))
            {
                // Both redirected streams are read asynchronously so the child cannot stall on a
                // full pipe; no handler is attached, so the lines are dropped.
                server.BeginOutputReadLine();
                server.BeginErrorReadLine();
                try
                {
                    var url = $"http://127.0.0.1:{port}/";
                    // Polls up to 120 times, 250 ms apart (about 30 seconds), until a TCP connect
                    // succeeds or the process exits; if neither happens the loop just ends and the
                    // requests below fail.
                    for (var i = 0; i < 120 && !server.HasExited; i++)
                    {
                        try
                        {
                            using (var client = new TcpClient())
                            {
                                client.Connect(IPAddress.Loopback, port);
                                break;
                            }
                        }
                        catch (SocketException)
                        {
                            await Task.Delay(250);
                        }
                    }

                    var builder = new ContainerBuilder();
                    builder.RegisterUpdateContext(new PortalConnectionInfo { Url = url });
                    var provider = builder.Build().Resolve<IPortalConfigurationProvider>();

                    var configuration = await provider.GetPortalConfiguration(url);

                    var portal = Assert.Single(configuration.Portals.Items);
                    Assert.Equal(new Guid(portalGuid), portal.Guid);
                    Assert.Equal(File.ReadAllText(Path.Combine(root.FullName, "out", "download", "Portals.xml")), File.ReadAllText(folder.Combine("Portals.xml")));
                    // A path with no file must answer 404, which WebRequest surfaces as a
                    // WebException carrying the response.
                    var missing = await Assert.ThrowsAsync<WebException>(() => WebRequest.CreateHttp(url + "download/Nothing.xml").GetResponseAsync());
                    Assert.Equal(HttpStatusCode.NotFound, ((HttpWebResponse)missing.Response).StatusCode);
                }
                finally
                {
                    // Kill and WaitForExit run even when an assertion fails, so the server process
                    // is stopped whatever the outcome.
                    server.Kill();
                    server.WaitForExit();
                }
            }
        }
    }
}
