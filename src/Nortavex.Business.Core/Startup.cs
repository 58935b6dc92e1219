/*
 * Registers the business layer's services with ContainerFactory when Init is called. Several
 * interfaces are bound to a factory that returns the customer-specific ICustom… implementation if
 * one is registered, and otherwise the default class. A custom registration therefore replaces the
 * default without any change here. Other services are bound directly from class to interface, or
 * are built from other container items such as the Portal and IDataLoader.
 */
using System;
using Nortavex.Business.Location;
using Nortavex.Business.Finance.VatDeclaration;
using Nortavex.Business.Finance.Processing.BuilderFactories;
using Nortavex.Business.Finance.Processing;
using Nortavex.Business.CRM.Documents;
using Nortavex.Business.License;
using Nortavex.Common.Payments.CustomerCreditTransferInitiation.Validation;
using OblaTec.BW2Browser.Tools;
using Nortavex.Business.Common;
using Nortavex.Business.Finance.GeneralLedger;

namespace Nortavex.Business
{
    public class Startup : IStartup, IDisposable
    {
        public void Dispose()
        {
        }

        public void Init()
        {
            ContainerFactory.Register<TimeIntervalValueProvider>();
            // The concrete class registered on the line above is the fallback this factory
            // resolves when no ICustomTimeIntervalValueProvider is registered.
            ContainerFactory.Register<ITimeIntervalValueProvider>(context =>
            {
                if (context.IsRegistered<ICustomTimeIntervalValueProvider>())
                {
                    return context.GetItem<ICustomTimeIntervalValueProvider>();
                }
                return context.GetItem<TimeIntervalValueProvider>();     
            });
            ContainerFactory.Register<IsrValidator, IIsrReferenceValidator>();
            ContainerFactory.Register<ScorValidator, IScorReferenceValidator>();
            ContainerFactory.Register<GeocodingService, IGeocodingService>();
            ContainerFactory.Register<IGeocodingProvider>(context =>
            {
                var portal = context.GetItem<OblaTec.BW2Browser.Portal>();
                // The provider is built from the Name of the Portal resolved from the container.
                return new NominatimGeocodingProvider(portal.Name);
            });

            ContainerFactory.Register<LicenseContractClientService>();
            ContainerFactory.Register<ILicenseContractClientService>(context =>
            {
                if (context.IsRegistered<ICustomLicenseContractClientService>())
                {
                    return context.GetItem<ICustomLicenseContractClientService>();
                }
                return context.GetItem<LicenseContractClientService>();
            });
            
            // The loader's constructor throws when a second loader is built in the process and
            // subscribes to portal events. The container must therefore create it at most once,
            // and the calculator receives it through ICurrencyLoader.
            ContainerFactory.RegisterInstance<ICurrencyLoader>(c => new DatabaseCurrencyLoader(c.GetItem<OblaTec.BW2Browser.Portal>()));
            ContainerFactory.RegisterInstance<ICurrencyCalculator>(c => new CurrencyCalculator(c.GetItem<ICurrencyLoader>()));
            
            // VatDeclaration       
            ContainerFactory.Register<VatDeclarationGenerator, IVatDeclarationGenerator>();
            // Processing > BuilderFactories
            ContainerFactory.Register<IBuilderFactory>(context => new BuilderFactoryByEndToEndId(context.GetItem<IDataLoader>(), BuilderFactoryMode.Automatic));
            // Together with the line above, BuilderFactoryByEndToEndId and BuilderFactoryByIsr are
            // each registered in Automatic and Manual mode. The counterparty-name factory is given
            // 5 as its second argument.
            ContainerFactory.Register<IBuilderFactory>(context => new BuilderFactoryByEndToEndId(context.GetItem<IDataLoader>(), BuilderFactoryMode.Manual));
            ContainerFactory.Register<IBuilderFactory>(context => new BuilderFactoryByIsr(context.GetItem<IDataLoader>(), BuilderFactoryMode.Automatic));
            ContainerFactory.Register<IBuilderFactory>(context => new BuilderFactoryByIsr(context.GetItem<IDataLoader>(), BuilderFactoryMode.Manual));
            ContainerFactory.Register<IBuilderFactory>(context => new BuilderFactoryByCounterPartyName(context.GetItem<IDataLoader>(), 5));

            // Common
            ContainerFactory.Register<PostalAddressFormatter>();
            ContainerFactory.Register<IPostalAddressFormatter>(context =>
            {
                if (context.IsRegistered<ICustomPostalAddressFormatter>())
                {
                    return context.GetItem<ICustomPostalAddressFormatter>();
                }
                // Unlike the time-interval and license fallbacks, the default here is constructed
                // directly rather than resolved, so this factory does not use the
                // PostalAddressFormatter registration above.
                return new PostalAddressFormatter();
            });
            ContainerFactory.Register<IEmployeeAbsenceTimeConverter>(context =>
            {
                if (context.IsRegistered<ICustomEmployeeAbsenceTimeConverter>())
                {
                    return context.GetItem<ICustomEmployeeAbsenceTimeConverter>();
                }
                return new EmployeeAbsenceTimeConverter();
            });
            // Each of these services is registered directly as its interface, with no custom
            // override.
            ContainerFactory.Register<DocumentProtocolLogService, IDocumentProtocolLogService>();
            ContainerFactory.Register<FinancialAccountBalanceCalculationService, IFinancialAccountBalanceCalculationService>();
            ContainerFactory.Register<CubeRefreshService, ICubeRefreshService>();
            ContainerFactory.Register<AdditionalRelationController, IAdditionalRelationController>();
        }
    }
}
