namespace Nortavex.ConsoleClient.Strategies
{
	using System;
	using System.Collections.Generic;
	using System.Diagnostics;
	using System.IO;
	using System.Linq;
	using System.Security.AccessControl;
	using System.Security.Principal;
	using System.Text.RegularExpressions;
	using System.Threading.Tasks;

	using Microsoft.Web.Administration;

	using Nortavex.Diagnostics.Extensions;

	using Newtonsoft.Json.Linq;

	/// <summary>
	/// Helper component for improving testability
	/// </summary>
	public static class WebAppHelper
	{
		/// <summary>
		/// Upper bound for polling a stopping pool; polling runs every 5 seconds, so at most about
		/// 13 checks.
		/// </summary>
		private const int WaitForAppPoolStopSeconds = 60;

		/// <summary>
		/// Container for distributive path and versions
		/// </summary>
		public class DistributiveVersion
		{
			/// <summary>
			/// Version
			/// </summary>
			public Version Version { get; set; }

			/// <summary>
			/// Path
			/// </summary>
			public string Path { get; set; }
		}

		/// <summary>
		/// Gets distributive version
		/// </summary>
		/// <param name="distributive">Distributive directory containing version as parent directory name</param>
		public static DistributiveVersion GetDistributiveVersion(string distributive)
		{
			return new DistributiveVersion
			{
				Version = new Version(Directory.GetParent(distributive).Name),
				Path = distributive
			};
		}

		/// <summary>
		/// Recursively copy files between directories
		/// </summary>
		/// <param name="sourcePath">Source path</param>
		/// <param name="targetPath">Target path</param>
		/// <param name="ts">Trace source</param>
		public static void CopyFilesRecursively(string sourcePath, string targetPath, TraceSource ts)
		{
			ts.Information($"Copy files from {sourcePath} to {targetPath}");

			//Now Create all of the directories
			foreach (string dirPath in Directory.GetDirectories(sourcePath, "*", SearchOption.AllDirectories))
			{
				// Target paths are built by text replacement of the source prefix, so every
				// occurrence of that text in the path is replaced.
				Directory.CreateDirectory(dirPath.Replace(sourcePath, targetPath));
			}

			//Copy all the files & Replaces any files with the same name
			foreach (string newPath in Directory.GetFiles(sourcePath, "*.*", SearchOption.AllDirectories))
			{
				File.Copy(newPath, newPath.Replace(sourcePath, targetPath), true);
			}
		}

		/// <summary>
		/// Get web application directory path
		/// </summary>
		/// <param name="portalWithVersionPath">Directory for portal and version, e.g.: /portal/4.2.2</param>
		public static string GetWebApplicationPath(string portalWithVersionPath)
		{
			return Path.Combine(portalWithVersionPath, "app");
		}

		/// <summary>
		/// Get web application log directory path
		/// </summary>
		/// <param name="portalWithVersionPath">Directory for portal and version, e.g.: /portal/4.2.2</param>
		public static string GetWebApplicationLogPath(string portalWithVersionPath)
		{
			return Path.Combine(portalWithVersionPath, "logs");
		}

		/// <summary>
		/// Copy portal directory log directory access permissions from old <paramref name="webAppPool"/> to the new
		/// log directory
		/// </summary>
		/// <param name="newLogDir">Path to the new portal version log directory</param>
		/// <param name="webAppPool">Web application pool</param>
		/// <param name="ts">Trace source</param>
		public static void UpdateLogFolderPermissions(string newLogDir, string webAppPool, TraceSource ts)
		{
			ts.Information($"Update log folder permission at {newLogDir}");
			var newLogDirectory = new DirectoryInfo(newLogDir);
			// The existing ACL is read and extended, so rules already on the directory are kept.
			var directorySecurity = newLogDirectory.GetAccessControl();

			using (var serverManager = new ServerManager())
			{
				var pool = serverManager.ApplicationPools[webAppPool];

				FileSystemAccessRule accessRule;

				switch (pool.ProcessModel.IdentityType)
				{
					// Pool identity accounts are granted by SID taken from the pool's
					// applicationPoolSid attribute, not by account name.
					case ProcessModelIdentityType.ApplicationPoolIdentity:
						accessRule = new FileSystemAccessRule(
							new SecurityIdentifier(pool.Attributes["applicationPoolSid"].Value.ToString()),
							FileSystemRights.FullControl,
							InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
							PropagationFlags.None,
							AccessControlType.Allow);

						break;
					case ProcessModelIdentityType.SpecificUser:
						accessRule = new FileSystemAccessRule(
							pool.ProcessModel.UserName,
							FileSystemRights.FullControl,
							InheritanceFlags.ContainerInherit | InheritanceFlags.ObjectInherit,
							PropagationFlags.None,
							AccessControlType.Allow);

						break;
					// Other identity types such as built-in accounts are not handled and abort the
					// update.
					default:
						throw new ArgumentOutOfRangeException();
				}

				directorySecurity.AddAccessRule(accessRule);
				newLogDirectory.SetAccessControl(directorySecurity);
			}
		}

		/// <summary>
		/// Stop IIS application pool
		/// </summary>
		/// <param name="webAppPool">
		/// Application pool name
		/// </param>
		/// <param name="ts">Trace source</param>
		public static void StopAppPool(string webAppPool, TraceSource ts)
		{
			ts.Information($"Stopping application pool {webAppPool}");
			using (var serverManager = new ServerManager())
			{
				var pool = serverManager.ApplicationPools[webAppPool];
				var poolState = pool.Stop();

				// Stop can return while the pool is still stopping; the loop then polls until
				// stopped or the timeout passes, and returns silently either way.
				if (poolState != ObjectState.Stopped)
				{
					var stopWatch = Stopwatch.StartNew();

					while (pool.State != ObjectState.Stopped)
					{
						if (stopWatch.Elapsed > TimeSpan.FromSeconds(WaitForAppPoolStopSeconds))
						{
							break;
						}

						ts.Information($"Waiting for application pool {webAppPool} to stop for {stopWatch.ElapsedMilliseconds} ms");

						Task.WaitAll(new[] { Task.Run(async () => await Task.Delay(TimeSpan.FromSeconds(5))) });
					}

					stopWatch.Stop();
				}
			}
		}

		/// <summary>
		/// Replace application references in the new updated web application to new portal directory
		/// </summary>
		/// <param name="webAppName">Web application name</param>
		/// <param name="webAppDir">New web application physical directory</param>
		/// <param name="ts">Trace source</param>
		public static void HrefReplace(string webAppName, string webAppDir, TraceSource ts)
		{
			ts.Information($"Href Replace for {webAppName} at {webAppDir}");

			var cportalIndex = Path.Combine(webAppDir, "CPortalWebApp", "dist", "index.html");
			var content = File.ReadAllText(cportalIndex);
			var newHref = $"<base href=\"/{webAppName}/\"";

			// Any base href beginning with "/CPortal" and ending with "/" is rewritten to the
			// application name, e.g. "/CPortalTest/" to "/shop/". The match is greedy and case
			// sensitive.
			var replaceRegex = new Regex("<base href=\"\\/CPortal.*\\/\"");
			content = replaceRegex
				.Replace(content, newHref);

			File.WriteAllText(cportalIndex, content);
		}

		/// <summary>
		/// Get merged app settings file content from the old settings with newly copied template settings
		/// </summary>
		/// <param name="appSetting">Old application settings</param>
		/// <param name="templateAppSetting">Populated template settings</param>
		/// <returns>Merged settings as JSON text</returns>
		public static string GetMergedAppSettingsWithTemplate(JObject appSetting, JObject templateAppSetting)
		{
			// Each template value holding a {{...}} placeholder is replaced by the value at the
			// same JSON path in the old settings; all other template values stay as shipped.
			foreach (var placeholder in WebAppHelper.FindPlaceholders(templateAppSetting))
			{
				WebAppHelper.ReplaceValueFromSource(appSetting, placeholder);
			}

			return templateAppSetting.ToString();
		}

		private static List<JProperty> FindPlaceholders(JToken token)
		{
			var result = new List<JProperty>();
			if (token is JObject jObject)
			{
				foreach (var property in jObject.Properties())
				{
					if (property.Value.Type == JTokenType.String)
					{
						if (WebAppHelper.IsPlaceholder(property.Value.ToString()))
						{
							result.Add(property);
						}
					}
					else
					{
						// Recursion covers nested objects and arrays, so placeholders at any depth
						// are found.
						result.AddRange(FindPlaceholders(property.Value));
					}
				}
			}
			else if (token is JArray jArray)
			{
				foreach (var item in jArray)
				{
					result.AddRange(FindPlaceholders(item));
				}
			}

			return result;
		}

		private static void ReplaceValueFromSource(JToken appSetting, JProperty targetProperty)
		{
			var source = appSetting.SelectToken(targetProperty.Path);

			if (source == null)
			{
				// A placeholder with no matching old setting stops the merge instead of writing
				// the placeholder text into the live config.
				throw new InvalidOperationException($"Couldn't merge the old appsetting.json with the new appsetting.template.json. The placeholder was found in: {targetProperty.Path}");
			}

			targetProperty.Value.Replace(source);
		}

		private static bool IsPlaceholder(string value)
		{
			// At least one character is needed between braces; "{{}}" is not a placeholder.
			return Regex.IsMatch(value, @"\{\{.+?\}\}");
		}
	}
}
