/*
 * Builds the dependency container and runs the home form as the application's message loop. It
 * migrates user settings when IsUpgrade is set, then reads update locations from app settings.
 * Next it registers the update module's types and then the console's own types. It disposes the
 * container when the home form is disposed.
 */
using System.Net;
using Autofac;
using Nortavex.Prime.AdminConsole.Controllers.Home;
using Nortavex.PrimeUpdate;
using System.Windows.Forms;
using System.Configuration;

namespace Nortavex.Prime.AdminConsole
{
    static class Startup
    {
        public static void Run()
        {
            // Raises the per-host outbound connection limit to 100.
            ServicePointManager.DefaultConnectionLimit = 100;
            if (Properties.Settings.Default.IsUpgrade)
            {
                // Upgrade copies settings from the previously installed version; clearing the flag
                // and saving keeps this from repeating on later starts.
                Properties.Settings.Default.Upgrade();
                Properties.Settings.Default.IsUpgrade = false;
                Properties.Settings.Default.Save();
            }

            var builder = new ContainerBuilder();

            var portal = new PortalConnectionInfo();                                  
            var updateUri = ConfigurationManager.AppSettings["ftpUpdateVersionUri"];
            var primeUpdaterUri = ConfigurationManager.AppSettings["primeUpdaterVersionUri"];
            var custompackage = ConfigurationManager.AppSettings["custompackage"];

            PrimeUpdate.Config.RegisterItems(builder, portal, updateUri, custompackage, primeUpdaterUri);
            Config.RegisterItems(builder);
            var container = builder.Build();
            var view = container.Resolve<IHomeController>().GetView().GetForm();
            view.Disposed += (s, e) => container.Dispose();
            Application.Run(view);
        }
    }
}
