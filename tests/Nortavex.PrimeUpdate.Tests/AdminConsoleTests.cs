/*
 * Tests the admin console as wired by the PrimeUpdate and AdminConsole container registrations,
 * and the home controller's view model. A HomeController built from fakes hands its model to a
 * capturing view, and the tests call the model's task delegates directly. This covers the title
 * and version text, the hotfix check and the server restart wait check.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;
using Autofac;
using Nortavex.Prime.AdminConsole.Controllers.Home;
using Nortavex.Prime.AdminConsole.Models;
using Nortavex.Prime.AdminConsole.Views;
using Nortavex.Prime.AdminConsole.Views.Home;
using Xunit;

namespace Nortavex.PrimeUpdate.Tests
{
    /// <summary>
    /// The AdminConsole as Startup joins it, and the rules of its home controller. Its windows
    /// need a display (run under xvfb-run).
    /// </summary>
    public class AdminConsoleTests
    {
        [Fact]
        public void StartupJoinsTheHomeControllerToTheMainWindow()
        {
            var builder = new ContainerBuilder();
            // The last argument is the updater address that later reappears in the download link.
            PrimeUpdate.Config.RegisterItems(builder, new PortalConnectionInfo(), "ftp://127.0.0.1/updates/", null, "http://127.0.0.1:9/primeupdater/");
            Prime.AdminConsole.Config.RegisterItems(builder);
            using (var container = builder.Build())
            {
                // The form comes from the controller's view, so this checks the controller, the
                // view and the form as they are wired together.
                var form = container.Resolve<IHomeController>().GetView().GetForm();

                // The view resolved directly from the container is the same object as the
                // controller's form.
                Assert.Same(container.Resolve<IHomeView>(), form);
                Assert.Equal(800, form.Width);
                var texts = AllTexts(form).ToList();
                Assert.Contains("Check for an new version...", texts);
                // The link text is built from the updater address and the installer file name.
                Assert.Contains(texts, t => t != null && t.StartsWith("<href=http://127.0.0.1:9/primeupdater/Nortavex.PrimeUpdate.msi>"));
                // Each resolution of IPortalUrlView gives a new instance.
                Assert.NotSame(container.Resolve<IPortalUrlView>(), container.Resolve<IPortalUrlView>());
            }
        }

        /// <summary>
        /// Collects the text of a control, of its tool strip items (which are not child controls),
        /// of its tab pages and of all child controls recursively. Tab pages are also child
        /// controls, so their texts can appear twice; the tests only check whether a text is
        /// present.
        /// </summary>
        private static IEnumerable<string> AllTexts(Control control)
        {
            yield return control.Text;
            if (control is ToolStrip strip)
            {
                foreach (ToolStripItem item in strip.Items)
                {
                    yield return item.Text;
                }
            }

            if (control is TabControl tabs)
            {
                foreach (TabPage page in tabs.TabPages)
                {
                    foreach (var text in AllTexts(page))
                    {
                        yield return text;
                    }
                }
            }

            foreach (Control child in control.Controls)
            {
                foreach (var text in AllTexts(child))
                {
                    yield return text;
                }
            }
        }

        /// <summary>
        /// Serves itself as every requested view and keeps the model passed to Init; the cast works
        /// only for views this class implements.
        /// </summary>
        private sealed class CapturingViewFactory : IViewFactory, IHomeView
        {
            public HomeViewModel Model { get; private set; }

            public TView GetView<TView>() where TView : IView => (TView)(object)this;

            public void Init(HomeViewModel model) => Model = model;

            public Form GetForm() => null;

            public void Dispose()
            {
            }
        }

        /// <summary>
        /// Returns the set configuration for any address; null stands for a failed connection.
        /// </summary>
        private sealed class FakeConfigurationProvider : IPortalConfigurationProvider
        {
            public PortalConfigurationInfo Configuration { get; set; }

            public Task<PortalConfigurationInfo> GetPortalConfiguration(string url) => Task.FromResult(Configuration);
        }

        /// <summary>
        /// Records each portal version it is asked about and always returns the same 5.2.3 hotfix.
        /// </summary>
        private sealed class FakeVersionProvider : INewVersionProvider
        {
            public List<string> Asked { get; } = new List<string>();

            public Task<HotFixItems> GetHotFixItems(string portalVersion)
            {
                Asked.Add(portalVersion);
                return Task.FromResult(new HotFixItems(new[] { "5.2.3/1_Base.BW2Item" }, "5.2.3/cportal", new Version(5, 2, 3)));
            }

            public Task<bool> HasLocalVersions() => Task.FromResult(true);

            public Task ClearLocalNewVersions() => Task.CompletedTask;

            /// <summary>
            /// Always reports a newer updater version, which makes HasNewVersionForUpdater true.
            /// </summary>
            public Task<string> GetNewVersionForPrimeUpdater(string version) => Task.FromResult("9.9.9.9");

            public string GetPrimeUpdaterVersionUri() => "http://127.0.0.1:9/primeupdater/";
        }

        /// <summary>
        /// GetView makes the controller initialise the view, which is how the model is captured;
        /// without that call the model stays null.
        /// </summary>
        private static HomeViewModel Model(PortalConfigurationInfo configuration, FakeVersionProvider versions = null)
        {
            var views = new CapturingViewFactory();
            var controller = new HomeController(views, new PortalConnectionInfo { Url = "http://127.0.0.1:9/prime" },
                new FakeConfigurationProvider { Configuration = configuration }, versions ?? new FakeVersionProvider());
            controller.GetView();
            return views.Model;
        }

        private static PortalConfigurationInfo Portal(string version) => new PortalConfigurationInfo
        {
            Portals = new Portals { Items = new List<PortalInfo> { new PortalInfo { DisplayName = "Demo", Version = version } } },
        };

        [Fact]
        public async Task TitleNamesThePortalAndItsVersionOrAFailedConnection()
        {
            var model = Model(Portal("5.2.0.0"));
            // The title quotes the portal's display name followed by its version, and
            // CurrentVersion is filled as a side effect.
            Assert.Equal("Updating default portal... \"Demo\" - 5.2.0.0", await model.GetTitleTask(model));
            Assert.Equal("5.2.0.0", model.CurrentVersion);

            var failed = Model(null);
            // Without a configuration the title reports a failed connection and CurrentVersion is
            // empty rather than null.
            Assert.Equal("Updating default portal... \"Unknown (connection failed)\"", await failed.GetTitleTask(failed));
            Assert.Equal(string.Empty, failed.CurrentVersion);
        }

        [Fact]
        public async Task CheckVersionFillsTheModelWithTheHotfixForThePortalsVersion()
        {
            var versions = new FakeVersionProvider();
            var model = Model(Portal("5.2.0.0"), versions);
            model.User = "anna";

            // The check asks the version provider once, with the portal's version exactly as
            // configured.
            await model.CheckVersionTask(model);

            Assert.Equal(new[] { "5.2.0.0" }, versions.Asked);
            Assert.Equal(new[] { "5.2.3/1_Base.BW2Item" }, model.VersionItems);
            Assert.Equal("5.2.3/cportal", model.CportalDistributive);
            Assert.True(model.HasNewVersionForUpdater);
            Assert.True(model.HasLocalVersions);
        }

        [Fact]
        public async Task UpdatePortalRefusesAShortServerRestartWait()
        {
            var model = Model(Portal("5.2.0.0"));
            model.User = "anna";
            model.VersionItems = new[] { "5.2.3/1_Base.BW2Item" };
            // 89 seconds is the short wait the test expects UpdatePortalTask to refuse with
            // ArgumentOutOfRangeException.
            model.WaitSecondsForServerRestart = 89;

            var error = await Assert.ThrowsAsync<ArgumentOutOfRangeException>(() => model.UpdatePortalTask(model));

            Assert.Contains("must be greater than zero", error.Message);
        }
    }
}
