/*
 * Registers the e-billing services at startup: the default ZugFerd generator, a rule for resolving
 * IZugFerdXmlGenerator, and the parser factory.
 */
namespace Nortavex.Business.eBilling
{
    using Nortavex.Business.eBilling.ZugFerd.V2._2;
    using Nortavex.Connectivity.eBilling.Interfaces;

    public class Startup : IStartup
    {
        public void Dispose()
        {
        }

        public void Init()
        {
            ContainerFactory.Register<ZugFerdXmlGenerator>();
            ContainerFactory.Register<IZugFerdXmlGenerator>(
                context =>
                    {
                        // If a custom generator is registered, it takes precedence over the
                        // default one.
                        if (context.IsRegistered<ICustomZugFerdXmlGenerator>())
                        {
                            return context.GetItem<ICustomZugFerdXmlGenerator>();
                        }

                        return context.GetItem<ZugFerdXmlGenerator>();
                    });

            ContainerFactory.Register<ZugferdParserFactory, IZugferdParserFactory>();
        }
    }
}
