/*
 * Tests for the cportal update service resolved from the container with a fake update context.
 * Install lays out an installed application and a hotfix distributive in a test folder, and the
 * tests check when an update is refused, when it is skipped and which context calls are logged.
 * The last tests cover the helpers that merge appsettings from a template and rewrite the base
 * href.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Autofac;
using Newtonsoft.Json.Linq;
using Nortavex.ConsoleClient.Strategies;
using Nortavex.PrimeUpdate.Services;
using Nortavex.PrimeUpdate.Services.HotFix;
using Xunit;

namespace Nortavex.PrimeUpdate.Tests
{
    public class CportalUpdateServiceTests
    {
        /// <summary>
        /// xUnit creates a new test class instance for each test, so every test starts with a fresh
        /// context and log.
        /// </summary>
        private readonly FakeUpdateContext context = new FakeUpdateContext();

        /// <summary>
        /// Each call builds a new container around the same context.
        /// </summary>
        private ICportalUpdateService Service()
        {
            var builder = new ContainerBuilder();
            builder.RegisterHotFixService(context);
            return builder.Build().Resolve<ICportalUpdateService>();
        }

        /// <summary>
        /// One item file, the given distributive path, and closing user sessions.
        /// </summary>
        private static HotFixUpdateDataInfo Data(string distributive) => new HotFixUpdateDataInfo
        {
            ItemFileNames = new[] { "1_a.BW2Item" },
            Distributive = distributive,
            IsCloseUserSessions = true,
        };

        /// <summary>An installed application at portal/5.2.0.0/app and a distributive at hotfix/5.3.0.0/cportal.</summary>
        private string Install(TestFolder folder, string installedPackage, string distributiveName, string distributivePackage)
        {
            var app = folder.Combine("portal", "5.2.0.0", "app");
            Directory.CreateDirectory(app);
            if (installedPackage != null)
            {
                folder.Write("portal/5.2.0.0/app/.custompackage", installedPackage);
            }

            folder.Write($"hotfix/5.3.0.0/{distributiveName}/app/web.dll", "new");
            if (distributivePackage != null)
            {
                folder.Write($"hotfix/5.3.0.0/{distributiveName}/app/.custompackage", distributivePackage);
            }

            // Points the fake web application at the installed app folder; the returned path is
            // the distributive folder passed to Update.
            context.WebApplication = new WebApp { Id = 7, Name = "shop", Path = app, Pool = "shop", ServerName = "Default Web Site" };
            return folder.Combine("hotfix", "5.3.0.0", distributiveName);
        }

        [Fact]
        public async Task UpdateWithoutDistributiveLeavesTheApplicationAndTakesNoLock()
        {
            await Service().Update(Data(null));

            // Without a distributive only the begin and end calls happen, with 0 and no lock.
            Assert.Equal(new[] { "BeginUpdate 0 nolock", "EndUpdate " }, context.Log);
        }

        [Fact]
        public async Task UpdateRefusesADistributiveOfAnotherCustomPackage()
        {
            using (var folder = new TestFolder())
            {
                // Installed package "abc" and a distributive folder named "cportalxyz" carrying
                // package "xyz".
                var distributive = Install(folder, "abc", "cportalxyz", "xyz");

                var error = await Assert.ThrowsAsync<UpdatingException>(() => Service().Update(Data(distributive)));

                Assert.Contains("custom package [abc] does not match distributive [cportalxyz]", error.Message);
                Assert.False(Directory.Exists(folder.Combine("portal", "5.3.0.0")));
            }
        }

        [Fact]
        public async Task UpdateRefusesADistributiveWithAPackageFileForAStandardInstallation()
        {
            using (var folder = new TestFolder())
            {
                // A standard installation with no package file is offered a distributive that has
                // one.
                var distributive = Install(folder, null, "cportal", "abc");

                var error = await Assert.ThrowsAsync<UpdatingException>(() => Service().Update(Data(distributive)));

                Assert.Contains("Web application has no custom package", error.Message);
                Assert.False(Directory.Exists(folder.Combine("portal", "5.3.0.0")));
            }
        }

        [Fact]
        public async Task UpdateSkipsAnApplicationThatIsNotOlder()
        {
            using (var folder = new TestFolder())
            {
                Install(folder, null, "cportal", null);
                folder.Write("older/5.1.0.0/cportal/app/web.dll", "old");

                await Service().Update(Data(folder.Combine("older", "5.1.0.0", "cportal")));

                Assert.False(Directory.Exists(folder.Combine("portal", "5.1.0.0")));
                // Nothing is copied and the application path is not changed.
                Assert.DoesNotContain(context.Log, l => l.StartsWith("UpdateWebApplicationPath"));
            }
        }

        [Fact]
        public async Task UpdateRefusesAnApplicationOutsideAVersionFolder()
        {
            using (var folder = new TestFolder())
            {
                var distributive = Install(folder, null, "cportal", null);
                Directory.CreateDirectory(folder.Combine("site", "app"));
                // The application's parent folder "site" is not a version, and the error names it.
                context.WebApplication.Path = folder.Combine("site", "app");

                var error = await Assert.ThrowsAsync<UpdatingException>(() => Service().Update(Data(distributive)));

                Assert.Contains("Directory name [site]", error.Message);
            }
        }

        [Fact]
        public void MergedAppSettingsTakeEachPlaceholderFromTheOldSettings()
        {
            // Template values of the form "{{name}}" take the value at the same path from the old
            // settings, keeping its type (1433 stays a number), and arrays match by index. Other
            // template values such as "new" replace the old ones, and "{{}}" is kept as text.
            var old = JObject.Parse(@"{ ""Db"": { ""Server"": ""sql01"", ""Port"": 1433 }, ""Hosts"": [ { ""Name"": ""a"" } ], ""Mode"": ""old"" }");
            var template = JObject.Parse(@"{ ""Db"": { ""Server"": ""{{server}}"", ""Port"": ""{{port}}"" }, ""Hosts"": [ { ""Name"": ""{{name}}"" } ], ""Mode"": ""new"", ""Empty"": ""{{}}"" }");

            var merged = JObject.Parse(WebAppHelper.GetMergedAppSettingsWithTemplate(old, template));

            Assert.Equal("sql01", (string)merged["Db"]["Server"]);
            Assert.Equal(1433, (int)merged["Db"]["Port"]);
            Assert.Equal("a", (string)merged["Hosts"][0]["Name"]);
            Assert.Equal("new", (string)merged["Mode"]);
            Assert.Equal("{{}}", (string)merged["Empty"]);
        }

        [Fact]
        public void MergedAppSettingsRefuseAPlaceholderWithoutOldValue()
        {
            // The placeholder at Db.Server has no old value, and the error names that dotted path.
            var old = JObject.Parse(@"{ ""Db"": { } }");
            var template = JObject.Parse(@"{ ""Db"": { ""Server"": ""{{server}}"" } }");

            var error = Assert.Throws<InvalidOperationException>(() => WebAppHelper.GetMergedAppSettingsWithTemplate(old, template));

            Assert.Contains("Db.Server", error.Message);
        }

        [Fact]
        public void HrefReplacePointsTheBaseHrefAtTheApplication()
        {
            using (var folder = new TestFolder())
            {
                // The index.html under CPortalWebApp/dist is rewritten so that its base href
                // becomes "/" plus the application name plus "/", with the rest of the file
                // unchanged.
                var index = folder.Write("app/CPortalWebApp/dist/index.html", "<head><base href=\"/CPortalTest/\"><title>x</title></head>");

                WebAppHelper.HrefReplace("shop", folder.Combine("app"), new System.Diagnostics.TraceSource("test"));

                Assert.Equal("<head><base href=\"/shop/\"><title>x</title></head>", File.ReadAllText(index));
            }
        }
    }
}
