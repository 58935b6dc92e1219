/*
 * Checks the provider that finds new portal versions in a local package folder and a published
 * updater version over HTTP. Each test resolves the provider from a container registered with an
 * unreachable FTP source, a package folder name and an updater URL, while TestFolder supplies a
 * fresh working directory in which that folder is laid out. The expected paths are full ones under
 * TestFolder, so the relative folder name is taken against the working directory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Autofac;
using Xunit;

namespace Nortavex.PrimeUpdate.Tests
{
    public class NewVersionProviderTests
    {
        private static INewVersionProvider Provider(string customPackage, string primeUpdaterVersionUri = "http://127.0.0.1:9/")
        {
            var builder = new ContainerBuilder();
            builder.RegisterNewVersionProvider("ftp://127.0.0.1:9/updates/", customPackage, primeUpdaterVersionUri);
            return builder.Build().Resolve<INewVersionProvider>();
        }

        [Fact]
        public async Task GetHotFixItemsTakesTheNewestLocalHotfixOfThePortalsMajorMinor()
        {
            using (var folder = new TestFolder())
            {
                // Folders of other major.minor pairs and a non-version name surround the expected
                // 5.2.3, which is the newest folder under 5.2.
                foreach (var version in new[] { "5.1.9", "5.2.1", "5.3.0", "notes" })
                {
                    Directory.CreateDirectory(folder.Combine("custom", version));
                }

                var first = folder.Write("custom/5.2.3/1_Base.BW2Item", "x");
                var second = folder.Write("custom/5.2.3/2_Fix.BW2Item", "x");
                // Only .BW2Item files count as items: the readme is left out, and the
                // cportalcustom subfolder comes back separately as CPortalDistr.
                folder.Write("custom/5.2.3/readme.txt", "x");
                Directory.CreateDirectory(folder.Combine("custom", "5.2.3", "cportalcustom"));

                var items = await Provider("custom").GetHotFixItems("5.2.0");

                Assert.Equal(new Version(5, 2, 3), items.Version);
                // Sorted here because the order in which the provider lists items is not asserted.
                Assert.Equal(new[] { first, second }, items.Bw2Items.OrderBy(i => i));
                Assert.Equal(folder.Combine("custom", "5.2.3", "cportalcustom"), items.CPortalDistr);
            }
        }

        [Fact]
        public async Task GetHotFixItemsRejectsAnEmptyPortalVersion()
        {
            // An empty portal version is rejected with ArgumentNullException specifically.
            await Assert.ThrowsAsync<ArgumentNullException>(() => Provider(null).GetHotFixItems(string.Empty));
        }

        [Fact]
        public async Task ClearLocalNewVersionsDeletesOnlyVersionFolders()
        {
            using (var folder = new TestFolder())
            {
                // One version folder next to a non-version folder; clearing must remove the first
                // and keep the second with its file.
                folder.Write("pkg/5.2.3/1_Base.BW2Item", "x");
                folder.Write("pkg/notes/keep.txt", "x");
                var provider = Provider("pkg");

                Assert.True(await provider.HasLocalVersions());
                await provider.ClearLocalNewVersions();

                Assert.False(await provider.HasLocalVersions());
                Assert.False(Directory.Exists(folder.Combine("pkg", "5.2.3")));
                Assert.True(File.Exists(folder.Combine("pkg", "notes", "keep.txt")));
            }
        }

        [Fact]
        public async Task GetNewVersionForPrimeUpdaterAnswersOnlyANewerPublishedVersion()
        {
            // The TestFolder is left unnamed: it only gives the provider an empty working
            // directory, and nothing inside it is checked.
            using (new TestFolder())
            using (var server = new LocalHttpServer(new Dictionary<string, string> { ["/updater/version.txt"] = "5.3.0.0" }))
            {
                // The URL has no trailing slash, yet the served path is /updater/version.txt, so
                // the provider adds the file name itself.
                var provider = Provider(null, server.BaseUrl + "updater");

                Assert.Equal("5.3.0.0", await provider.GetNewVersionForPrimeUpdater("5.2.9.0"));
                Assert.Equal(string.Empty, await provider.GetNewVersionForPrimeUpdater("5.3.0.0"));
            }
        }
    }
}
