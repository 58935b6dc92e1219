/*
 * Checks what the part's startup registers in the shared ContainerFactory. InitPart finds the
 * Startup type by name in the extension assembly, creates it even through a non-public
 * constructor, and calls Init. The container is static, so registrations made here remain for
 * later tests.
 */
using System;
using Nortavex.BW2Client.Extensions.Barcode;
using Nortavex.BW2Client.Extensions.ProtocolHandling;
using Nortavex.BW2Client.Extensions.Tools;
using Xunit;

namespace Nortavex.BW2Client.Extensions.Tests
{
    public class StartupTests
    {
        public class CustomPrimeRefHandler : ICustomPrimeRefHandlingService
        {
            public void Run(OblaTec.BW2Browser.IApplicationContext context)
            {
            }

            public void Dispose()
            {
            }
        }

        private static void InitPart()
        {
            // As the client does: every IStartup of the part's assembly is created and initialised.
            var startupType = typeof(JSONHelper).Assembly.GetType("Nortavex.BW2Client.Extensions.Startup");
            ((IStartup)Activator.CreateInstance(startupType, true)).Init();
        }

        [Fact]
        public void InitRegistersThePartsServices()
        {
            InitPart();

            Assert.IsType<PictureResizingService>(ContainerFactory.GetItem<OblaTec.BW2Browser.Tools.IPictureResizingService>());
            Assert.IsType<BarcodeService>(ContainerFactory.GetItem<IBarcodeService>());
        }

        [Fact]
        public void CustomPrimeRefHandlerTakesOverTheProtocol()
        {
            InitPart();
            // Registered after Init, yet the protocol handling service then resolves to this
            // handler, so the service is picked at lookup time rather than during Init.
            ContainerFactory.Register<CustomPrimeRefHandler, ICustomPrimeRefHandlingService>();

            Assert.IsType<CustomPrimeRefHandler>(ContainerFactory.GetItem<IProtocolHandlingService>());
        }
    }
}
