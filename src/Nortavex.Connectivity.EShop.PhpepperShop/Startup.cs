using OblaTec.BusinessSuite;
using Nortavex.Connectivity.EShop.PhpepperShop;
using Nortavex.Connectivity.EShop.PhpepperShop.Connection;
using Nortavex.Connectivity.EShop.PhpepperShop.StockQuantities;

namespace Nortavex.Connectivity.EShop
{
    //This project contains eshop connection module for one ecosystem - phpepper shop.
    public class Startup : IStartup
    {
        public void Dispose()
        {
        }

        public void Init()
        {
            // Both concrete types are registered so that the interface factories below can resolve
            // them as fallbacks when no custom implementation is registered.
            ContainerFactory.Register<EShopsExport>();
            ContainerFactory.Register<EShopsImport>();
            //Register default interface for import. If there is any custom interface registered for import please use it, otherwise use default phpepper implementation.
            ContainerFactory.Register<IEShopImport>(context => context.IsRegistered<ICustomEShopImport>() ? context.GetItem<ICustomEShopImport>()
                : context.GetItem<EShopsImport>());
            //Register default interface for export. If there is any custom interface registered for export please use it, otherwise use default phpepper implementation.
            ContainerFactory.Register<IEShopExport>(context => context.IsRegistered<ICustomEShopExport>() ? context.GetItem<ICustomEShopExport>()
                : context.GetItem<EShopsExport>());
            // The calculator, file client and command client follow the same pattern: a registered
            // custom interface takes precedence over the built-in phpepper implementation.
            ContainerFactory.Register<StockQuantityCalculator>();
            ContainerFactory.Register<IStockQuantityCalculator>(context => context.IsRegistered<ICustomStockQuantityCalculator>() ? context.GetItem<ICustomStockQuantityCalculator>()
                : context.GetItem<StockQuantityCalculator>());
            // FtpShopClient and HttpShopCommandClient must be registered before the factory
            // lambdas call GetItem on them.
            ContainerFactory.Register<FtpShopClient>();
            ContainerFactory.Register<IShopFileClient>(context => context.IsRegistered<ICustomShopFileClient>() ? context.GetItem<ICustomShopFileClient>()
                : context.GetItem<FtpShopClient>());
            ContainerFactory.Register<HttpShopCommandClient>();
            ContainerFactory.Register<IShopCommandClient>(context => context.IsRegistered<ICustomShopCommandClient>() ? context.GetItem<ICustomShopCommandClient>()
                : context.GetItem<HttpShopCommandClient>());
    }
}
}
