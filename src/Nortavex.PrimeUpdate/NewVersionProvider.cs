/*
 * Finds hotfixes for a portal version, preferring version-named folders already on disk and
 * falling back to an FTP server, and separately checks a download location for a newer updater
 * version. GetHotFixItems scans local folders first; if none fits, it lists the FTP directory,
 * downloads the best matching zip, extracts it into a local version folder and then reads the
 * hotfix contents from that folder. The local version folders therefore act as a cache, which
 * HasLocalVersions reports on and ClearLocalNewVersions empties. Local paths are resolved against
 * the process working directory at each call.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Nortavex.Utils;

namespace Nortavex.PrimeUpdate
{
    internal class NewVersionProvider : INewVersionProvider
    {
        /// <summary>
        /// Relative name, so the file is written to and read from the current working directory.
        /// </summary>
        private const string FileVersionName = "version.txt";
        private readonly string ftpUpdateVersionUri;
        private readonly string primeUpdaterVersionUri;
        /// <summary>
        /// Optional subfolder name; when set it is appended both to the FTP base address and to the
        /// local storage folder.
        /// </summary>
        private readonly string customPackage;

        public NewVersionProvider(string ftpUpdateVersionUri, string customPackage, string primeUpdaterVersionUri)
        {
            this.customPackage = customPackage;
            // Normalises to exactly one trailing slash, e.g. "base/" or "base" becomes "base/",
            // and with customPackage "pkg" becomes "base/pkg/".
            this.ftpUpdateVersionUri = ftpUpdateVersionUri.TrimEnd('/') + "/";
            if (!string.IsNullOrEmpty(customPackage))
            {
                this.ftpUpdateVersionUri = this.ftpUpdateVersionUri + this.customPackage + "/";
            }
            this.primeUpdaterVersionUri = primeUpdaterVersionUri;
        }

        public async Task<HotFixItems> GetHotFixItems(string portalVersion)
        {
            if (portalVersion.IsEmpty())
            {
                throw new ArgumentNullException(nameof(portalVersion));
            }

            // A malformed version string makes this constructor throw before any disk or network
            // access.
            var currentVersion = new Version(portalVersion);

            var directoryEntries = await GetLocalDirectories();//try local update
            // Local entries are full paths, so they are cut to folder names that can parse as
            // versions.
            directoryEntries = directoryEntries.Select(x => Path.GetFileName(x)).ToList();
            var version = GetMatchingHotfixVersion(currentVersion, directoryEntries);

            if (version != null)
            {
                // A local hit is used as is, without contacting the FTP server.
                return GetHotFixFiles(version);
            }

            directoryEntries = await GetListRemoteDirectory();
            // Remote entries are archive names, so the extension is stripped, e.g. "5.2.7.zip"
            // becomes "5.2.7".
            directoryEntries = directoryEntries.Select(x => Path.GetFileNameWithoutExtension(x)).ToList();

            version = GetMatchingHotfixVersion(currentVersion, directoryEntries);
            if (version == null)
            {
                // No newer hotfix anywhere: empty item list with null folder and version.
                return new HotFixItems(Array.Empty<string>(), null, null);
            }

            var tmpVersionDirectory = Path.Combine(GetLocalVersionDirectory(), version.ToString());
            // The archive is extracted into the same folder GetHotFixFiles reads, so later calls
            // find this version locally.
            await DownloadItems(version + ".zip", tmpVersionDirectory);
            return GetHotFixFiles(version);
        }

        /// <summary>
        /// Picks the newest entry with the same major and minor version that is strictly newer than
        /// the portal, e.g. portal 5.2.1 with entries "5.2.3", "5.2.7", "5.3.0", "misc" yields
        /// 5.2.7; unparsable names are skipped and null means no match.
        /// </summary>
        private static Version GetMatchingHotfixVersion(Version portalVersion, ICollection<string> directoryEntries)
        {
            if (directoryEntries.Count == 0)
            {
                return null;
            }

            var versions = new List<Version>();
            foreach (var itemName in directoryEntries)
            {
                if (Version.TryParse(itemName, out var itemVersion) &&
                    portalVersion.Major == itemVersion.Major &&
                    portalVersion.Minor == itemVersion.Minor &&
                    portalVersion < itemVersion)
                {
                    versions.Add(itemVersion);
                }
            }
            return versions.OrderByDescending(x => x).FirstOrDefault();
        }

        /// <summary>
        /// Recursively deletes every version-named folder under the local storage folder; other
        /// folders are left alone.
        /// </summary>
        public async Task ClearLocalNewVersions()
        {
            var fileStorageEntries = await GetLocalDirectories();
            var listDirectory = fileStorageEntries;
            if (listDirectory.IsEmpty())
            {
                return;
            }

            await Task.Run(() =>
            {
                foreach (var directoryName in listDirectory)
                {
                    Directory.Delete(directoryName, true);
                }
            });
        }

        /// <summary>
        /// Returns the version text from the remote version file when it is strictly newer than the
        /// given version, otherwise an empty string.
        /// </summary>
        public async Task<string> GetNewVersionForPrimeUpdater(string version)
        {
            // The old copy is removed first so a failed download cannot leave a stale file that
            // would be read below.
            if (File.Exists(FileVersionName))
            {
                File.Delete(FileVersionName);
            }
            using (var client = new WebClient())
            {
                var uri = new Uri(primeUpdaterVersionUri.TrimEnd('/') + "/" + FileVersionName);
                try
                {
                    await client.DownloadFileTaskAsync(uri, FileVersionName);
                }
                catch
                {
                    //file can't be downloaded
                }
            }
            // A missing file here means the download failed.
            if (!File.Exists(FileVersionName))
            {
                return string.Empty;
            }

            var newVersion = File.ReadAllText(FileVersionName);

            if (newVersion.IsEmpty())
            {
                return string.Empty;
            }

            if (!Version.TryParse(newVersion, out var primeVersion))
            {
                return string.Empty;
            }

            // Example: with version "2.1.0", a file containing "2.1.0" gives an empty string and
            // "2.2.0" returns "2.2.0".
            return new Version(version) >= primeVersion ? string.Empty : newVersion;
        }

        public async Task<bool> HasLocalVersions()
        {
            var fileStorageEntries = await GetLocalDirectories();
            return !fileStorageEntries.IsEmpty();
        }

        public string GetPrimeUpdaterVersionUri()
        {
            return primeUpdaterVersionUri;
        }

        /// <summary>
        /// Expects the extracted folder to hold *.BW2Item files and at most one "cportal*"
        /// subfolder; SingleOrDefault gives null when there is none and throws when there are
        /// several.
        /// </summary>
        private HotFixItems GetHotFixFiles(Version version)
        {
            var tmpDirectory = Path.Combine(GetLocalVersionDirectory(), version.ToString());
            var bw2ItemsPath = Directory.GetFiles(tmpDirectory, "*.BW2Item");
            var packageUpdatesDirectory = Directory.GetDirectories(tmpDirectory, "cportal*").SingleOrDefault();

            return new HotFixItems(bw2ItemsPath, packageUpdatesDirectory, version);
        }

        /// <summary>
        /// Returns full paths of the immediate subfolders whose names parse as versions.
        /// </summary>
        private async Task<ICollection<string>> GetLocalDirectories()
        {
            return await Task.FromResult(
                Directory.GetDirectories(GetLocalVersionDirectory())
                .Select(i => new DirectoryInfo(i))
                .Where(i => Version.TryParse(i.Name, out var ver))
                .Select(i => i.FullName).ToList());
        }

        /// <summary>
        /// Creates the package subfolder so GetDirectories does not fail before anything has been
        /// downloaded.
        /// </summary>
        private string GetLocalVersionDirectory()
        {
            var directory = Directory.GetCurrentDirectory();
            if (!string.IsNullOrEmpty(customPackage))
            {
                directory = Path.Combine(directory, customPackage);
                Directory.CreateDirectory(directory);
            }
            return directory;
        }

        /// <summary>
        /// Reads the FTP name listing line by line, one entry per line.
        /// </summary>
        private async Task<ICollection<string>> GetListRemoteDirectory()
        {
            var result = new List<string>();

            var request = (FtpWebRequest)WebRequest.Create(ftpUpdateVersionUri);
            request.Credentials = GetRequestCredentials();
            request.Method = WebRequestMethods.Ftp.ListDirectory;
            request.UseBinary = true;
            request.UsePassive = true;

            var response = await request.GetResponseAsync();
            using (var ftpResponse = (FtpWebResponse)response)
            {
                using (var streamReader = new StreamReader(ftpResponse.GetResponseStream()))
                {
                    while (!streamReader.EndOfStream)
                    {
                        var file = await streamReader.ReadLineAsync();
                        result.Add(file);
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// The archive is saved next to the target folder as "&lt;folder&gt;.zip"; CreateNew throws
        /// if that file already exists, and the finally block deletes the archive whether or not
        /// extraction succeeds.
        /// </summary>
        private async Task DownloadItems(string itemsFile, string folderName)
        {
            if (!Directory.Exists(folderName))
            {
                Directory.CreateDirectory(folderName);
            }
            var request = (FtpWebRequest)WebRequest.Create(ftpUpdateVersionUri + "/" + itemsFile);
            request.Credentials = GetRequestCredentials();
            request.Method = WebRequestMethods.Ftp.DownloadFile;
            request.UseBinary = true;
            request.UsePassive = true;
            
            var zipFileName = folderName + ".zip";
            using (var response = (FtpWebResponse)await request.GetResponseAsync())
            {
                try
                {
                    using (var responseStream = response.GetResponseStream())
                    {
                        using (var fileStream = new FileStream(zipFileName, FileMode.CreateNew))
                        {
                            responseStream.CopyTo(fileStream);
                        }
                        ZipFile.ExtractToDirectory(zipFileName, folderName);
                    }
                }
                finally
                {
                    File.Delete(zipFileName);
                }
            }
        }

        /// <summary>
        /// The same anonymous login is used for both the listing and the download.
        /// </summary>
        private static NetworkCredential GetRequestCredentials()
        {
            return new NetworkCredential("anonymous", "anonymous@updates.example");
        }
    }
}
