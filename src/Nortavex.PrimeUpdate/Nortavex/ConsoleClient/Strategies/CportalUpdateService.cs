/*
 * Upgrades a web application hosted in IIS to the version in a distributive directory. DoUpdate
 * asks the context for the current application. It derives the installed version from the
 * directory layout and skips the update when that version is not older. It checks that the custom
 * package markers agree, then builds a sibling version directory from the distributive. It carries
 * over web.config, the merged appsettings and Portals.xml, repoints the IIS virtual directory, and
 * finally stores the new path through the context. The old version directory stays on disk.
 */
namespace Nortavex.ConsoleClient.Strategies
{
	using System;
	using System.Diagnostics;
	using System.IO;
	using System.Linq;
	using System.Security.AccessControl;
	using System.Security.Principal;
	using System.Threading.Tasks;

	using Microsoft.Web.Administration;
	using Nortavex.Diagnostics.Extensions;
	using Nortavex.PrimeUpdate.Services;
	using Nortavex.PrimeUpdate.Services.HotFix;

	/// <summary>
	/// Web application update service
	/// </summary>
	internal class CportalUpdateService : UpdateService<HotFixUpdateDataInfo>, ICportalUpdateService
	{
		/// <summary>
		/// Static trace source passed to the WebAppHelper calls and used by the static helpers
		/// below; DoUpdate's own messages go through trace.
		/// </summary>
		private static readonly TraceSource ts = new TraceSource("LegacyTraceSource");

		/// <summary>
		/// Initializes a new instance of the <see cref="CportalUpdateService"/> class
		/// </summary>
		public CportalUpdateService(IUpdateContext context) : base(context)
		{
		}

		/// <inheritdoc />
		protected override bool ShouldCreateMaintenanceLock => false;

		/// <inheritdoc />
		protected override async Task DoUpdate(HotFixUpdateDataInfo data)
		{
			// A missing distributive is not an error; the web application is simply left as it is.
			if (data.Distributive == null)
			{
				trace.Warning("Web application distributive is not found. Skipping web application update....");
				return;
			}

			var webApp = (await this.Context.GetWebApplication());
			var oldAppDirInfo = new DirectoryInfo(webApp.Path);

			// The path is checked on the local file system, so the updater must run on the machine
			// that hosts the site.
			if (!oldAppDirInfo.Exists)
			{
				throw new InvalidOperationException($@"Web application physical directory does not exist [{webApp.Path}]. Nortavex Prime Updater for versions 5.6 and newer should be executed on the web server.");
			}

			var oldVersionDirInfo = oldAppDirInfo.Parent;
			var oldVersionRootDirInfo = oldVersionDirInfo.Parent;

			if (!Version.TryParse(oldVersionDirInfo.Name, out var currentVersion))
			{
				throw new InvalidOperationException($@"Web application should be installed into a version directory of the form [X.X.X.X/app]. Directory name [{oldVersionDirInfo.Name}] cannot be converted into a valid version. Full path: [{webApp.Path}]");
			}

			var distributiveVersion = WebAppHelper.GetDistributiveVersion(data.Distributive);
			if (currentVersion >= distributiveVersion.Version)
			{
				trace.Information("Web application is up to date. Skipping web application update....");
				return;
			}

			var distributiveName = new DirectoryInfo(data.Distributive).Name;
			string customPackageName = null;
			// An absent marker file, or one holding only whitespace, means the application has no
			// custom package.
			var oldCustomPackageFile = Path.Combine(webApp.Path, ".custompackage");
			if (File.Exists(oldCustomPackageFile))
			{
				customPackageName = File.ReadAllText(oldCustomPackageFile)?.Trim();
			}

			// Both checks run before anything is copied, so a mismatch throws with the disk
			// unchanged.
			AssertCustomPackageName(distributiveName, customPackageName);
			AssertCustomPackage(distributiveVersion.Path, customPackageName);

			trace.Information($"Updating web application from version {currentVersion} to {distributiveVersion.Version}....");

			if(!string.IsNullOrEmpty(customPackageName))
				trace.Information($"Web application has custom package [{customPackageName}]");

			var newPortalWithVersionDir = Path.Combine(oldVersionRootDirInfo.FullName, distributiveVersion.Version.ToString());
			var newAppDir = WebAppHelper.GetWebApplicationPath(newPortalWithVersionDir);
			var logNewDir = WebAppHelper.GetWebApplicationLogPath(newPortalWithVersionDir);

			WebAppHelper.CopyFilesRecursively(distributiveVersion.Path, newPortalWithVersionDir, ts);
			// newLogDir must come from the copy just made, so the distributive has to contain a
			// logs directory.
			WebAppHelper.UpdateLogFolderPermissions(logNewDir, webApp.Pool, ts);

			// Runs after the distributive copy, so the old web.config overwrites the one the
			// distributive shipped.
			CopyConfigs(webApp.Path, newAppDir);
			CopyPortalsXml(webApp.Path, newAppDir);

			WebAppHelper.HrefReplace(webApp.Name, newAppDir, ts);

			// IIS is switched only after all files are in place, so the site serves the old
			// directory until this point.
			UpdateIis(webApp.Name, newAppDir, webApp.ServerName);

			await Context.UpdateWebApplicationPath(newAppDir, webApp.Id);
		}

		/// <summary>
		/// With custom package abc, the distributive folder must be named cportalabc in any case;
		/// with no package it must be named cportal.
		/// </summary>
		private static void AssertCustomPackageName(string distributiveName, string customPackageName)
		{
			if (!string.IsNullOrEmpty(customPackageName))
			{
				if (!string.Equals(distributiveName, $"cportal{customPackageName}", StringComparison.CurrentCultureIgnoreCase))
				{
					throw new InvalidOperationException($"Web application custom package [{customPackageName}] does not match distributive [{distributiveName}]");
				}
			}
			else
			{
				if (!string.Equals(distributiveName, "cportal", StringComparison.CurrentCultureIgnoreCase))
				{
					throw new InvalidOperationException($"Web application has no custom package and does not match distributive [{distributiveName}]");
				}
			}
		}

		/// <summary>
		/// The distributive's app/.custompackage must exist and match the application's package
		/// when one is set, and must be absent when none is set.
		/// </summary>
		private static void AssertCustomPackage(string distributivePath, string customPackageName)
		{
			var packageFile = Path.Combine(distributivePath, "app", ".custompackage");

			if (!string.IsNullOrEmpty(customPackageName))
			{
				if (!File.Exists(packageFile))
				{
					throw new InvalidOperationException($"Distributive [{distributivePath}] contains no custompackage file. Web application custom package [{customPackageName}]");
				}

				var distribCustomPackageName = File.ReadAllText(packageFile)?.Trim();

				if (!string.Equals(distribCustomPackageName, customPackageName, StringComparison.CurrentCultureIgnoreCase))
				{
					throw new InvalidOperationException($"Web application custom package [{customPackageName}] does not match distributive custom package [{distribCustomPackageName}]");
				}
			}
			else
			{
				if (File.Exists(packageFile))
				{
					throw new InvalidOperationException($"Distributive [{distributivePath}] contains  custompackage file. Web application has no custom package");
				}
			}
		}

		/// <summary>
		/// serverName is used as the IIS site name and webAppName as the application path /name;
		/// only the root virtual directory's physical path changes before CommitChanges.
		/// </summary>
		private static void UpdateIis(string webAppName, string newPath, string serverName)
		{
			ts.Information($"Update IIS {webAppName}-{serverName} at {newPath}");
			using (var serverManager = new ServerManager())
			{
				serverManager.Sites[serverName].Applications[@"/" + webAppName].VirtualDirectories[@"/"].PhysicalPath = newPath;
				serverManager.CommitChanges();
			}
		}

		/// <summary>
		/// appsettings.template.json is renamed into place. Each {{...}} placeholder in it is then
		/// replaced with the value at the same JSON path in the old appsettings.json. A path
		/// missing from the old file throws.
		/// </summary>
		private static void CopyConfigs(string oldPath, string newAppDir)
		{
			ts.Information($"Copy configs from {oldPath} to {newAppDir}");

			File.Copy(Path.Combine(oldPath, "web.config"), Path.Combine(newAppDir, "web.config"), true);

			var newConfigFile = Path.Combine(newAppDir, "appsettings.json");

			File.Move(Path.Combine(newAppDir, "appsettings.template.json"), newConfigFile);

			var oldAppsettingsJson = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(oldPath, "appsettings.json")));
			var newAppsettingsJson = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(newConfigFile));
			var mergedSettings = WebAppHelper.GetMergedAppSettingsWithTemplate(oldAppsettingsJson, newAppsettingsJson);

			File.WriteAllText(newConfigFile, mergedSettings);
		}

		/// <summary>
		/// The Download folder must already exist in the new app directory, since File.Copy does
		/// not create directories.
		/// </summary>
		private static void CopyPortalsXml(string oldPath, string newAppDir)
		{
			ts.Information($"Copy Portals.xml from {oldPath} to {newAppDir}");

			File.Copy(Path.Combine(oldPath, "Download", "Portals.xml"), Path.Combine(newAppDir, "Download", "Portals.xml"), true);
		}
	}
}
