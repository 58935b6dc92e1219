using System;
using System.Diagnostics;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security;
using System.Security.Permissions;
using System.Threading.Tasks;
using Autofac;
using Nortavex.Diagnostics.Extensions;
using Nortavex.Prime.AdminConsole.Models;
using Nortavex.Prime.AdminConsole.Properties;
using Nortavex.Prime.AdminConsole.Views;
using Nortavex.Prime.AdminConsole.Views.Home;
using Nortavex.PrimeUpdate;
using Nortavex.PrimeUpdate.Services;
using Nortavex.PrimeUpdate.Services.HotFix;
using Nortavex.Utils;
namespace Nortavex.Prime.AdminConsole.Controllers.Home
{
    internal class HomeController : BaseController, IHomeController
    {
        private static readonly TraceSource trace = new TraceSource("LegacyTraceSource");
        private readonly PortalConnectionInfo portalConnection;
        private readonly IPortalConfigurationProvider portalConfigurationProvider;
        private readonly INewVersionProvider newVersionProvider;

        private const int DefaultWaitSecondsForUserToCloseSessions = 60;
        private const int DefaultWaitSecondsForServiceRestart = 60;
        private const int DefaultWaitSecondsForServerRestart = 120; 

        private const int ErrorWaitSecondsForRestartServer = 89;
        private const int ErrorWaitSecondsForRestartService = 59;
        private const int ErrorWaitSecondsForUserToCloseSessions = 0;

        private readonly TimeSpan autoCheckVersionTime = TimeSpan.FromHours(10);

        public HomeController(
            IViewFactory viewFactory,
            PortalConnectionInfo portalConnection,
            IPortalConfigurationProvider portalConfigurationProvider,
            INewVersionProvider newVersionProvider)
            : base(viewFactory)
        {
            this.portalConnection = portalConnection;
            this.portalConfigurationProvider = portalConfigurationProvider;
            this.newVersionProvider = newVersionProvider;
        }

        public IHomeView GetView()
        {
            var model = new HomeViewModel
            {
                GetTitleTask = GetTitle,
                CheckVersionTask = CheckVersion,
                ClearNewVersionsTask = ClearNewVersions,
                UpdatePortalTask = UpdatePortal,
                CheckPortalConnectionTask = CheckPortalConnection,
                ResetPortalUrlTask = ResetPortalUrl,
                AboutTask = About,
                User = portalConnection.User,
                Password = portalConnection.Password,
                WaitSecondsForUserToCloseSessions = DefaultWaitSecondsForUserToCloseSessions,
                WaitSecondsForServiceRestart = DefaultWaitSecondsForServiceRestart,
                WaitSecondsForServerRestart = DefaultWaitSecondsForServerRestart,
                AutoCheckVersionTime = autoCheckVersionTime,
                PrimeUpdaterVersionUri = newVersionProvider.GetPrimeUpdaterVersionUri(),
            };

            var view = ViewFactory.GetView<IHomeView>();
            view.Init(model);
            return view;
        }

        private static AppDomain CreateDomain()
        {
            var domain = AppDomain.CreateDomain(
                "UpdateContextDomain",
                AppDomain.CurrentDomain.Evidence,
                new AppDomainSetup
                {
                    ApplicationBase = AppDomain.CurrentDomain.BaseDirectory,
                    LoaderOptimization = LoaderOptimization.MultiDomainHost,
                },
                new PermissionSet(PermissionState.Unrestricted));
            return domain;
        }
        private string GetVersionInAppDomain()
        {
            var domain = CreateDomain();
            var updType = typeof(UpdateContextWrapper);
            var updating =
                (UpdateContextWrapper) domain.CreateInstanceAndUnwrap(updType.Assembly.FullName, updType.FullName);
            updating.Init(portalConnection);

            var version = updating.GetPortalVersion();
            try
            {
                AppDomain.Unload(domain);
            }
            catch (Exception ex)
            {
                trace.Error1(ex, "Failed to unload domain");
            }

            return version;
        }

        private void UpdatePortalInAppDomain(HotFixUpdateDataInfo data)
        {
            var domain = CreateDomain();
            var updType = typeof(UpdateContextWrapper);
            var updating =
                (UpdateContextWrapper) domain.CreateInstanceAndUnwrap(updType.Assembly.FullName, updType.FullName);

            updating.Init(portalConnection);
            updating.Update(data);
            try
            {
                AppDomain.Unload(domain);
            }
            catch (Exception ex)
            {
                trace.Error1(ex, "Failed to unload domain");
            }
        }

        private async Task<string> GetTitle(HomeViewModel model)
        {
            var portalConfiguration = await portalConfigurationProvider.GetPortalConfiguration(portalConnection.Url);
            if (portalConfiguration == null)
            {
                model.CurrentVersion = string.Empty;
                return $"{Resources.UpdatingPortalText} \"Unknown (connection failed)\"";
            }

            var info = portalConfiguration.Portals.Items.First();

            if (info.Version.IsEmpty() && !portalConnection.User.IsEmpty() && !portalConnection.Password.IsEmpty())
                info.Version = await Task.Run(() =>
                {
                    return GetVersionInAppDomain();
                });

            model.CurrentVersion = info.Version;

            return Resources.UpdatingPortalText +
                   $" \"{info.DisplayName}\"" + (info.Version.IsEmpty() ? string.Empty : $" - {info.Version}");
        }

        private async Task CheckVersion(HomeViewModel model)
        {
            portalConnection.User = model.User;
            Settings.Default.User = model.User;
            Settings.Default.Save();

            var assembly = Assembly.GetExecutingAssembly();
            var assemblyInfo = FileVersionInfo.GetVersionInfo(assembly.Location);

            var newUpdaterVersion = await newVersionProvider.GetNewVersionForPrimeUpdater(assemblyInfo.FileVersion);
            model.HasNewVersionForUpdater = !newUpdaterVersion.IsEmpty();

            portalConnection.Password = model.Password ?? string.Empty;

            var portalConfiguration = await portalConfigurationProvider.GetPortalConfiguration(portalConnection.Url);
            var version = portalConfiguration.Portals.Items.First().Version;

            if (version.IsEmpty())
            {
                if (portalConnection.User.IsEmpty())
                    throw new ArgumentNullException(Resources.UserText);

                version = await Task.Run(() =>
                {
                    return GetVersionInAppDomain();
                });
            }

            var hotFixItems = await newVersionProvider.GetHotFixItems(version);
            model.CurrentVersion = version;
            model.VersionItems = hotFixItems.Bw2Items;
            model.CportalDistributive = hotFixItems.CPortalDistr;
            model.HasLocalVersions = await newVersionProvider.HasLocalVersions();
        }

        private async Task ClearNewVersions()
        {
            await newVersionProvider.ClearLocalNewVersions();
        }

        private async Task UpdatePortal(HomeViewModel model)
        {
            if (model.VersionItems.IsEmpty())
                throw new ArgumentNullException(nameof(model.VersionItems));

            portalConnection.User = model.User;
            Settings.Default.User = model.User;
            Settings.Default.Save();

            portalConnection.Password = model.Password ?? string.Empty;
            if (portalConnection.User.IsEmpty())
                throw new ArgumentNullException(Resources.UserText);

            if (model.WaitSecondsForServerRestart <= ErrorWaitSecondsForRestartServer)
                throw new ArgumentOutOfRangeException(
                    string.Format(Resources.TheValueForText + " \"{0}\" " +
                                  string.Format(Resources.MustBeGreaterThanText, ErrorWaitSecondsForRestartServer),
                        Resources.WaitSecondsForServerRestartText),
                    innerException: null);

            if (model.WaitSecondsForServiceRestart <= ErrorWaitSecondsForRestartService)
                throw new ArgumentOutOfRangeException(
                    string.Format(Resources.TheValueForText + " \"{0}\" " +
                                  string.Format(Resources.MustBeGreaterThanText, ErrorWaitSecondsForRestartService),
                        Resources.WaitSecondsForServiceRestartText),
                    innerException: null);

            if (model.WaitSecondsForUserToCloseSessions <= ErrorWaitSecondsForUserToCloseSessions)
                throw new ArgumentOutOfRangeException(
                    string.Format(Resources.TheValueForText + " \"{0}\" " +
                                  string.Format(Resources.MustBeGreaterThanText, ErrorWaitSecondsForUserToCloseSessions),
                        Resources.WaitSecondsForUserToCloseSessionsText),
                    innerException: null);

            var updateDataInfo = new HotFixUpdateDataInfo
            {
                IsCloseUserSessions = true,
                WaitSecondsForServerRestart = model.WaitSecondsForServerRestart,
                WaitSecondsForServiceRestart = model.WaitSecondsForServiceRestart,
                WaitSecondsForUserToCloseSessions = model.WaitSecondsForUserToCloseSessions,
                ItemFileNames = model.VersionItems.ToArray(),
                Distributive = model.CportalDistributive
            };

            await Task.Run(() => UpdatePortalInAppDomain(updateDataInfo));
        }

        private async Task<bool> CheckPortalConnection(HomeViewModel model)
        {
            portalConnection.Url = Settings.Default.PortalUrl;
            portalConnection.User = Settings.Default.User;
            model.User = portalConnection.User;
            if (!portalConnection.Url.IsEmpty() && Uri.TryCreate(portalConnection.Url, UriKind.Absolute, out _))
                return true;

            using (var view = ViewFactory.GetView<IPortalUrlView>())
            {
                var urlModel = new PortalUrlModel
                {
                    Value = portalConnection.Url
                };

                view.Init(urlModel);
                view.ShowDialog();
                portalConnection.Url = urlModel.Value;
            }

            Settings.Default.PortalUrl = portalConnection.Url;
            Settings.Default.Save();

            return await Task.FromResult(!portalConnection.Url.IsEmpty() &&
                                         Uri.TryCreate(portalConnection.Url, UriKind.Absolute, out _));
        }

        private async Task ResetPortalUrl(HomeViewModel model)
        {
            portalConnection.Url = string.Empty;
            Settings.Default.PortalUrl = string.Empty;
            Settings.Default.Save();
            model.CurrentVersion = null;
            await Task.FromResult<object>(null);
        }

        private async Task About()
        {
            var assembly = Assembly.GetExecutingAssembly();
            using (var view = ViewFactory.GetView<IAboutView>())
            {
                var model = new AboutModel
                {
                    Version = assembly.GetName().Version.ToString(),
                    Copyright = GetAttributeValue<AssemblyCopyrightAttribute>(assembly, a => a.Copyright),
                    Built = System.IO.File.GetLastWriteTime(assembly.Location).ToLongDateString()
                };

                view.Init(model);
                view.ShowDialog();
            }

            await Task.FromResult<object>(null);
        }

        private string GetAttributeValue<TAttr>(Assembly assembly, Func<TAttr, string> resolveFunc)
            where TAttr : Attribute
        {
            var attributesList = assembly.GetCustomAttributes(typeof(TAttr), false);
            if (attributesList.IsEmpty())
                return string.Empty;

            var attributesItem = (TAttr) attributesList[0];
            return resolveFunc(attributesItem);
        }
    }

    /**
     * Do not edit code here. This class is used by main Domain and its code
     * lies in another domain.
     **/

    public class UpdateContextWrapper : MarshalByRefObject
    {
        private IUpdateContext updateContext;
        private IHotFixUpdateService hotFixUpdateService;
        private ICportalUpdateService cportalUpdateService;

        public void Init(PortalConnectionInfo portalConnection)
        {
            var updater = new ContainerBuilder();
            PrimeUpdate.Config.RegisterItems(updater, portalConnection, string.Empty, null, string.Empty);
            Config.RegisterItems(updater);
            var container = updater.Build();
            updateContext = container.Resolve<IUpdateContext>();
            hotFixUpdateService = container.Resolve<IHotFixUpdateService>();
            cportalUpdateService = container.Resolve<ICportalUpdateService>();
        }

        public string GetPortalVersion()
        {
            try
            {
                var version = updateContext.GetPortalVersion().Result.ToString();
                updateContext.Close().Wait();
                return version;
            }
            catch (AggregateException ex)
            {
                throw new UpdatingException(
                    string.Join(";", ex.Flatten().InnerExceptions.Select(e => e.Message)),
                    UpdatingExceptionLevel.Error);
            }
        }

        public void Update(HotFixUpdateDataInfo data)
        {
            try
            {
                cportalUpdateService.Update(data).Wait();
                hotFixUpdateService.Update(data).Wait();
                updateContext.Close().Wait();
            }
            catch (AggregateException ex)
            {
                throw new UpdatingException(string.Join(";", ex.Flatten().InnerExceptions.Select(e => e.Message)),
                    UpdatingExceptionLevel.Error);
            }
            catch (Exception ex)
            {
                throw new UpdatingException(ex.Message, UpdatingExceptionLevel.Error);
            }
        }
    }
}
