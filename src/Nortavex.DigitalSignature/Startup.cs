/*
 * Registers DigitalSigningServiceFactory in the container as the implementation of
 * IDigitalSigningServiceFactory when Init runs; Dispose releases nothing.
 */
using OblaTec.BW2Browser;
using Nortavex.Diagnostics;
using Nortavex.ObjectModel;

namespace Nortavex.DigitalSignature
{
    public class Startup : IStartup
    {
        public void Dispose()
        {
        }

        public void Init()
        {
            ContainerFactory.Register<DigitalSigningServiceFactory, IDigitalSigningServiceFactory>();
        }
    }
}
