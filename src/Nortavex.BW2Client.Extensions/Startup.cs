/*
 * Sets up this extension's services at startup. Init first assigns the role security settings
 * importer on Portal, then registers implementations with ContainerFactory, mostly as
 * class-to-interface pairs. Several registrations are factories that resolve their own
 * dependencies from the container when requested, such as the Portal handed to the localization,
 * picture, spell-checker and user settings services. The application context is registered once
 * and exposed through two interfaces that delegate to that registration. Dispose releases nothing.
 */
using System;
using System.Collections.Generic;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using Nortavex.BW2Client.Extensions.Authentication;
using Nortavex.BW2Client.Extensions.Barcode;
using Nortavex.BW2Client.Extensions.Grid;
using Nortavex.BW2Client.Extensions.ImportSolution;
using Nortavex.BW2Client.Extensions.MenuActions;
using Nortavex.BW2Client.Extensions.ProtocolHandling;
using Nortavex.BW2Client.Extensions.ServerEvents;
using Nortavex.BW2Client.Extensions.Services;
using Nortavex.BW2Client.Extensions.SpellChecking;
using Nortavex.BW2Client.Extensions.Tools;
using Nortavex.BW2Client.Extensions.UserSettings;

namespace Nortavex.BW2Client.Extensions
{
    /// <summary>
    /// Startup class.
    /// </summary>
    class Startup : IStartup, IDisposable
    {
        #region IStartup implementation

        public void Init()
        {
            // This importer is assigned as a static setting on Portal, not registered in the
            // container.
            Portal.RoleSecuritySettingsImporter = new RoleSecuritySettingsImporter();

            // The context is built from the container's validator and the IProtocolHandlingService
            // sequence it supplies, so the handler registration below feeds into it.
            ContainerFactory.RegisterInstance(c => new ApplicationContext(
                c.GetItem<IApplicationContextValidator>(),
                c.GetItem<IEnumerable<IProtocolHandlingService>>()));

            // Both interfaces resolve by asking the container for ApplicationContext, so each
            // yields what that one registration produces rather than a separately built object.
            ContainerFactory.RegisterInstance<IApplicationContextInitializer>(c => c.GetItem<ApplicationContext>());
            ContainerFactory.RegisterInstance<IApplicationContext>(c => c.GetItem<ApplicationContext>());

            // PrimeRef protocol routing service.
            ContainerFactory.Register<PrimeRefHandlingService, IPrimeRefHandlingService>();
            // The handler is picked at resolve time: a registered ICustomPrimeRefHandlingService
            // takes precedence, otherwise the PrimeRefHandlingService registered above is used.
            ContainerFactory.Register<IProtocolHandlingService>(c =>
            {
                // Try custom PrimeRef protocol routing service.
                if (c.IsRegistered<ICustomPrimeRefHandlingService>())
                {
                    return c.GetItem<ICustomPrimeRefHandlingService>();
                    
                }
                return c.GetItem<IPrimeRefHandlingService>();
            });

            ContainerFactory.Register<Interactive, IInteractive>();

            ContainerFactory.Register<PlaceholderService, IPlaceholderService>();

            ContainerFactory.Register<BarcodeService, IBarcodeService>();

            ContainerFactory.Register<MenuItemsMapper, IMenuItemsMapper>();
            ContainerFactory.Register<InteractiveContext, IInteractiveContext>();
            
            ContainerFactory.Register<ServerEventService, IServerEventService>();

            ContainerFactory.Register<SessionService, ISessionService>();

            ContainerFactory.Register<BusinessItemTextService, IBusinessItemTextService>();

            ContainerFactory.Register<BusinessItemsImporter, IBusinessItemsImporter>();
            ContainerFactory.Register<SetPropertyValueService, ISetPropertyValueService>();

            ContainerFactory.Register<WindowsHelloAuthService, IWindowsHelloAuthService>();

            // These factories call GetItem<Portal>() when they are resolved, so they rely on the
            // container being able to supply a Portal at that point.
            ContainerFactory.RegisterInstance<ILocalizationService>(c => new LocalizationService(c.GetItem<Portal>()));

            ContainerFactory.RegisterInstance<IPictureService>(c => new PictureService(c.GetItem<Portal>()));

            ContainerFactory.Register<HyperlinkInteractive, IHyperlinkInteractive>();
            ContainerFactory.Register<AnchorsInteractive, IAnchorsInteractive>();

            ContainerFactory.RegisterInstance<IEditorSpellCheckerController>(c => new EditorSpellCheckerController(c.GetItem<Portal>()));

            ContainerFactory.Register<ItemAutoupdateController, IItemAutoupdateController>();
            ContainerFactory.Register<PictureResizingService, IPictureResizingService>();
            ContainerFactory.RegisterInstance<IUserSettingsCacheManager>(c => new UserSettingsCacheManager(c.GetItem<Portal>()));
            ContainerFactory.Register<RegenerateMutationService, IRegenerateMutationService>();
        }

        public void Dispose()
        {
        }

        #endregion
    }
}
