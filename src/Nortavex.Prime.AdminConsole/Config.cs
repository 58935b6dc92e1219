/*
 * Registers the console's view factory, views and home controller with an Autofac builder; Startup
 * calls it after the update module's registrations and before building the container.
 */
using Autofac;
using Nortavex.Prime.AdminConsole.Controllers.Home;
using Nortavex.Prime.AdminConsole.Views;
using Nortavex.Prime.AdminConsole.Views.Home;

namespace Nortavex.Prime.AdminConsole
{
    static class Config
    {
        public static void RegisterItems(this ContainerBuilder builder)
        {
            // The factory holds the component context so it can resolve views after the container
            // is built.
            builder.Register(s => new ViewFactory(s.Resolve<IComponentContext>()))
                .As<IViewFactory>()
                .SingleInstance();
            builder.RegisterType<HomeView>()
                .As<IHomeView>()
                .SingleInstance();
            // Without SingleInstance, each resolve creates a new form.
            builder.RegisterType<PortalUrlView>()
                .As<IPortalUrlView>();
            builder.RegisterType<ItemGuidsView>()
                .As<IItemGuidsView>();
            builder.RegisterType<AboutView>()
            .As<IAboutView>();
            builder.RegisterType<HomeController>()
                .As<IHomeController>()
                .SingleInstance();
        }
    }
}
