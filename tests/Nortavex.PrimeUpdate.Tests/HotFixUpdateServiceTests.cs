/*
 * Drives the hotfix update service through an Autofac container wired to a FakeUpdateContext and
 * judges it by the call sequence in the fake's Log and the properties left on the fake items.
 * Helpers register solutions by guid with a current version, give each hotfix file a header naming
 * its solution, solution version and item, and build update data whose waits of 30, 120 and 60
 * seconds reappear in the logged BeginUpdate and restart lines. The tests cover a full update,
 * three refusals that must come before any logged call, a version downgrade that must still
 * release the lock, and a failed server restart.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Autofac;
using Nortavex.PrimeUpdate.Services.HotFix;
using Xunit;

namespace Nortavex.PrimeUpdate.Tests
{
    public class HotFixUpdateServiceTests
    {
        private readonly FakeUpdateContext context = new FakeUpdateContext();

        /// <summary>
        /// A new container is built on each call, but all of them resolve against this test's
        /// single context; xUnit creates a new class instance, and so a fresh context, for every
        /// test.
        /// </summary>
        private IHotFixUpdateService Service()
        {
            var builder = new ContainerBuilder();
            builder.RegisterHotFixService(context);
            return builder.Build().Resolve<IHotFixUpdateService>();
        }

        /// <summary>
        /// The item logs under its guid, so "Import A" in Log means a file of solution A.
        /// </summary>
        private void AddSolution(string guid, string currentVersion)
        {
            var solution = new FakeUpdateContext.FakeItem(guid, context.Log);
            solution.Properties["CurrentVersion"] = currentVersion;
            context.Items[guid] = solution;
        }

        /// <summary>
        /// PortalGuid is always "portal"; ItemGuid names the item the file carries, which need not
        /// exist in Items.
        /// </summary>
        private void AddFile(string file, string solutionGuid, string solutionVersion, string itemGuid)
        {
            context.Headers[file] = new Dictionary<string, string>
            {
                ["SolutionGuid"] = solutionGuid,
                ["SolutionVersion"] = solutionVersion,
                ["PortalGuid"] = "portal",
                ["ItemGuid"] = itemGuid,
            };
        }

        private static HotFixUpdateDataInfo Data(params string[] files) => new HotFixUpdateDataInfo
        {
            ItemFileNames = files,
            IsCloseUserSessions = true,
            WaitSecondsForUserToCloseSessions = 30,
            WaitSecondsForServerRestart = 120,
            WaitSecondsForServiceRestart = 60,
        };

        [Fact]
        public async Task UpdateImportsAllFilesInNumberOrderThenWritesTheSolutionVersions()
        {
            AddSolution("A", "5.2.0.3");
            AddSolution("B", "5.2.0.3");
            context.Items["itemOfA"] = new FakeUpdateContext.FakeItem("itemOfA", context.Log);
            // The files are passed unsorted; the expected Imports run 2, 3, 10, so the leading
            // number is compared as a number, where a string sort would put 10 first.
            AddFile(@"hotfix/10_Last.BW2Item", "A", "5.2.1.0", "itemOfA");
            // "unknown" has no Items entry, so GetItem returns null for it and the update is still
            // expected to finish.
            AddFile(@"hotfix/2_First.BW2Item", "B", "5.2.0.7", "unknown");
            AddFile(@"hotfix/3_Second.BW2Item", "A", "5.2.1.0", "itemOfA");
            // A failed service restart still lets Update complete without throwing, unlike a
            // failed server restart in the last test.
            context.ServiceRestarts = false;

            await Service().Update(Data(@"hotfix/10_Last.BW2Item", @"hotfix/2_First.BW2Item", @"hotfix/3_Second.BW2Item"));

            // GetItem lines and every line about itemOfA are filtered out, leaving the order that
            // matters: lock, imports, saves and disposals of the solutions, unlock, and only then
            // the restarts. Save A precedes Save B even though B's file is imported first.
            Assert.Equal(new[]
            {
                "BeginUpdate 30 lock",
                "Import B hotfix/2_First.BW2Item",
                "Import A hotfix/3_Second.BW2Item",
                "Import A hotfix/10_Last.BW2Item",
                "Save A",
                "Save B",
                "Dispose A",
                "Dispose B",
                "EndUpdate lock-1",
                "RestartServer 120",
                "RestartService 60",
            }, context.Log.Where(l => !l.StartsWith("GetItem") && !l.Contains("itemOfA")));
            Assert.Equal("5.2.1.0", context.Items["A"]["CurrentVersion"]);
            Assert.Equal("5.2.1.0", context.Items["A"]["UploadVersion"]);
            Assert.Equal("5.2.0.7", context.Items["B"]["CurrentVersion"]);
            // Only the presence of the itemOfA export is checked, not its place in the sequence.
            Assert.Contains("Export itemOfA", context.Log);
        }

        [Fact]
        public async Task UpdateRefusesAUserWithoutPermissionBeforeLocking()
        {
            // With permission refused nothing at all is logged, so this check precedes BeginUpdate
            // and every item lookup.
            context.Permission = false;

            var error = await Assert.ThrowsAsync<UpdatingException>(() => Service().Update(Data("1_a.BW2Item")));

            Assert.Equal(UpdatingExceptionLevel.Critical, error.Level);
            Assert.Contains("anna", error.Message);
            Assert.Empty(context.Log);
        }

        [Fact]
        public async Task UpdateRefusesOpenSessionsUnlessTheyMayBeClosed()
        {
            // Two open sessions with IsCloseUserSessions false must refuse, again before anything
            // is logged.
            context.PendingSessions = 2;
            var data = Data("1_a.BW2Item");
            data.IsCloseUserSessions = false;

            var error = await Assert.ThrowsAsync<UpdatingException>(() => Service().Update(data));

            Assert.Contains("Number of sessions: 2", error.Message);
            Assert.Empty(context.Log);
        }

        [Fact]
        public async Task UpdateRefusesAnEmptyFileListAsNonCritical()
        {
            // An empty file list is refused at the NonCritical level, unlike the Critical
            // refusals, and also before any logged call.
            var error = await Assert.ThrowsAsync<UpdatingException>(() => Service().Update(Data()));

            Assert.Equal(UpdatingExceptionLevel.NonCritical, error.Level);
            Assert.Empty(context.Log);
        }

        [Fact]
        public async Task UpdateOfAnOlderSolutionVersionFailsAndReleasesTheLock()
        {
            AddSolution("A", "5.2.0.3");
            AddFile("1_a.BW2Item", "A", "5.2.0.1", "item");

            var error = await Assert.ThrowsAsync<UpdatingException>(() => Service().Update(Data("1_a.BW2Item")));

            Assert.Equal(UpdatingExceptionLevel.Critical, error.Level);
            Assert.Contains("less than current", error.Message);
            Assert.DoesNotContain(context.Log, l => l.StartsWith("Import"));
            Assert.Equal(new[] { "Dispose A", "EndUpdate lock-1" }, context.Log.Skip(context.Log.Count - 2));
        }

        [Fact]
        public async Task UpdateAcceptsAVersionWithoutRevision()
        {
            AddSolution("A", "5.2.0.3");
            AddFile("1_a.BW2Item", "A", "5.2.1", "item");

            await Service().Update(Data("1_a.BW2Item"));

            Assert.Equal("5.2.1", context.Items["A"]["CurrentVersion"]);
        }

        [Fact]
        public async Task UpdateReportsAServerThatDoesNotRestart()
        {
            AddSolution("A", "5.2.0.3");
            // A file at the same version as current is accepted, so the import happens and the
            // failure comes only from RestartServer returning false, after which RestartService is
            // never called.
            AddFile("1_a.BW2Item", "A", "5.2.0.3", "item");
            context.ServerRestarts = false;

            var error = await Assert.ThrowsAsync<UpdatingException>(() => Service().Update(Data("1_a.BW2Item")));

            Assert.StartsWith("Failed to restart server", error.Message);
            Assert.Contains("Import A 1_a.BW2Item", context.Log);
            Assert.DoesNotContain(context.Log, l => l.StartsWith("RestartService"));
        }
    }
}
