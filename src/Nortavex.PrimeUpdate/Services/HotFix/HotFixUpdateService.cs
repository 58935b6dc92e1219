/*
 * Applies a hotfix by importing a set of item files into the solutions they belong to. It first
 * reads each file's header and groups the files by solution GUID. Each solution is opened writable
 * once, and its installed version is checked against the file's version. Every file from every
 * solution is then imported in one global order taken from the numeric prefix of its file name.
 * After all imports succeed, each solution's version fields are set and saved. Opened solutions
 * are always disposed, whether grouping, importing or saving fails.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.Utils;
using System.IO;

namespace Nortavex.PrimeUpdate.Services.HotFix
{
    class HotFixUpdateService : UpdateService<HotFixUpdateDataInfo>, IHotFixUpdateService
    {
        public HotFixUpdateService(IUpdateContext context) : base(context)
        {
        }

        /// <summary>
        /// Runs inside the base Update, after validation and BeginUpdate; any exception here is
        /// rethrown by the base as a Critical UpdatingException.
        /// </summary>
        protected override async Task DoUpdate(HotFixUpdateDataInfo data)
        {
            var solutionItemsArray = await GetHotFixSolutionItemsArray(data);

            try
            {
                // Flattens every (solution, file) pair and orders them by file-name prefix, so
                // files from different solutions interleave; for example "002_b.xml" from solution
                // A runs between "001_a.xml" and "003_c.xml" from solution B. A prefix that is not
                // an integer makes Convert.ToInt32 throw before any import runs, because OrderBy
                // buffers the whole sequence.
                var items = solutionItemsArray
                    .SelectMany(solutionItems => solutionItems, (solutionItems, file) => new {
                        solutionItems, file
                    })
                    .Select(c => new {
                        c.solutionItems,
                        c.file,
                        sortOrder = Convert.ToInt32(Path.GetFileName(c.file).Split('_').First())
                    })
                    .Select(c => new {
                        solution = c.solutionItems.Solution,
                        c.file,
                        c.sortOrder
                    })
                    .OrderBy(i => i.sortOrder);

                foreach (var item in items)
                {
                    await item.solution.Import(item.file);
                }

                // Versions are written only after every import has finished without error, so a
                // failed import leaves the stored versions unchanged.
                foreach (var solutionItems in solutionItemsArray)
                {
                    await AssignSolutionVersion(solutionItems.Solution, solutionItems.Version);
                }
            }
            finally
            {
                // The solution items were opened in GetHotFixSolutionItemsArray and are owned
                // here, so they are disposed even when an import or save throws.
                foreach (var solutionItems in solutionItemsArray.Select(i => i.Solution))
                {
                    solutionItems.Dispose();
                }
            }
        }

        /// <summary>
        /// Adds to the base checks (null data, permission, open sessions) that at least one item
        /// file is given; this is the one NonCritical failure in the shown flow.
        /// </summary>
        protected override async Task Validate(HotFixUpdateDataInfo data)
        {
            await base.Validate(data);

            if (data.ItemFileNames.IsEmpty())
            {
                throw new UpdatingException("ItemFileNames is empty", UpdatingExceptionLevel.NonCritical);
            }
        }

        /// <summary>
        /// Groups the files by the SolutionGuid in their headers, opening each solution once and
        /// requiring that all files of a solution share one PortalGuid and SolutionVersion. Before
        /// a file is added, the item it names is exported to a folder named by today's date. On any
        /// failure, the solutions opened so far are disposed and the exception is rethrown, so the
        /// caller only owns the solutions after a successful return.
        /// </summary>
        private async Task<IEnumerable<HotFixSolutionItems>> GetHotFixSolutionItemsArray(HotFixUpdateDataInfo data)
        {
            if (data.ItemFileNames.IsEmpty())
            {
                return Enumerable.Empty<HotFixSolutionItems>();
            }

            var result = new Dictionary<string, HotFixSolutionItems>();
            // The sortable "s" format starts with the date as yyyy-MM-dd, so the first ten
            // characters give a folder name per day.
            var exportFolderName = DateTime.Today.ToString("s").Substring(0, 10);
            try
            {
                foreach (var file in data.ItemFileNames)
                {
                    var header = await Context.GetFileHeader(file);
                    var solutionGuid = header["SolutionGuid"];
                    var solutionVersion = header["SolutionVersion"];
                    var portalGuid = header["PortalGuid"];

                    // Only the first file seen for a solution GUID opens and version-checks the
                    // solution; later files reuse that entry and are compared against it.
                    if (!result.TryGetValue(solutionGuid, out var solutionItems))
                    {
                        var solution = await GetSolution(file, solutionGuid, solutionVersion);
                        
                        solutionItems = new HotFixSolutionItems()
                        {
                            PortalGuid = portalGuid,
                            Version = solutionVersion,
                            Solution = solution
                        };

                        result.Add(solutionGuid, solutionItems);
                    }

                    if (portalGuid != solutionItems.PortalGuid)
                    {
                        throw new UpdatingException($"PortalGuid is not equals with an other item in the file: {file}", UpdatingExceptionLevel.Critical);
                    }

                    if (solutionVersion != solutionItems.Version)
                    {
                        throw new UpdatingException($"Solution version is not equals with an other item in the file: {file}", UpdatingExceptionLevel.Critical);
                    }

                    var itemGuid = header["ItemGuid"];
                    // Any exception from fetching or exporting the item is swallowed, and the file
                    // is still added for import; a null item skips the export.
                    try
                    {
                        using (var item = await Context.GetItem(itemGuid))
                        {
                            await item?.Export(exportFolderName);
                        }
                    }
                    catch
                    {
                    }
                    
                    solutionItems.Add(file);
                    solutionItems = null;
                }
            }
            catch
            {
                foreach (var i in result.Values)
                {
                    i.Solution.Dispose();
                }

                result.Clear();
                throw;
            }

            return result.Values;
        }

        private async Task<IUpdateContextItem> GetSolution(string file, string solutionGuid, string solutionVersion)
        {
            string currentVersion = string.Empty;
            IUpdateContextItem result = null;
            try
            {
                result = await Context.GetItem(solutionGuid, isReadOnly: false);
                currentVersion = result["CurrentVersion"].ToString();

                var loadedVersion = ParseVersion(solutionVersion);
                var currentLoadedVersion = ParseVersion(currentVersion);

                if (new Version(loadedVersion.Major, loadedVersion.Minor) != new Version(currentLoadedVersion.Major, currentLoadedVersion.Minor))
                {
                    throw new UpdatingException($"Solution major version is not equals with current in the file ({file}): {solutionVersion} != {currentVersion}", UpdatingExceptionLevel.Critical);
                }

                if (new Version(Math.Max(loadedVersion.Build, 0), Math.Max(loadedVersion.Revision, 0)) < new Version(Math.Max(currentLoadedVersion.Build, 0), Math.Max(currentLoadedVersion.Revision, 0)))
                {
                    throw new UpdatingException($"Solution minor version is less than current in the file ({file}): {solutionVersion} < {currentVersion}", UpdatingExceptionLevel.Critical);
                }

                return result;
            }
            catch
            {
                result?.Dispose();
                throw;
            }
        }

        /// <summary>
        /// Sets both UploadVersion and CurrentVersion to the version from the file headers and
        /// persists them.
        /// </summary>
        private async Task AssignSolutionVersion(IUpdateContextItem solution, string version)
        {
            solution["UploadVersion"] = version;
            solution["CurrentVersion"] = version;
            await solution.Save();
        }

        private static Version ParseVersion(string versionString)
        {
            var versionParts = versionString.Split('.');
            if (versionParts.Length > 4)
            {
                versionString = string.Join(".", versionParts.Take(4));
            }
            return new Version(versionString);
        }
    }
}
