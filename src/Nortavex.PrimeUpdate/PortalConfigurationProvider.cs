/*
 * Resolves a portal's configuration from its URL. It first calls a WCF service whose address is
 * derived from the URL and saves the result as Portals.xml in the working directory. If that call
 * throws or returns null, it downloads Portals.xml over HTTP and deserializes it. Both paths
 * replace Portals.xml in the working directory, so the file reflects whichever source succeeded
 * last.
 */
namespace Nortavex.PrimeUpdate
{
	using System;
	using System.Diagnostics;
	using System.IO;
	using System.Net;
	using System.ServiceModel;
	using System.Threading.Tasks;

	using Nortavex.Diagnostics.Extensions;
	using Nortavex.Mobile.Services;
	using Nortavex.Utils;
	using Nortavex.WS.Entities;
	using Task = System.Threading.Tasks.Task;

	class PortalConfigurationProvider : IPortalConfigurationProvider
	{
		private static readonly TraceSource trace = new TraceSource("LegacyTraceSource");

		private const string PortalsXmlFileName = "Portals.xml";

		private const string UserAgent = "BW2Startup";

		public async Task<PortalConfigurationInfo> GetPortalConfiguration(string url)
		{
            try
            {
				var info = await GetPortalConfigurationFromService(url);
				// A null service result also falls through to the HTTP download.
				if(info!=null)
                {
					var portalDownloadFilePath = Path.Combine(Directory.GetCurrentDirectory(), PortalsXmlFileName);
					if (File.Exists(portalDownloadFilePath))
					{
						File.Delete(portalDownloadFilePath);
					}
					File.WriteAllText(portalDownloadFilePath, info.Serialize(true));
					return info;
				}
            }
            catch
            {
				// Every exception is swallowed here, including failures while writing the file,
				// and only a warning is logged.
				trace.Warning($"Failed to get configuration via ws-api service for portal {url}. Trying to download portals.xml....");
            }

			// Errors from the fallback are not caught and reach the caller.
			return (await GetPortalsXml(url)).Deserialize<PortalConfigurationInfo>();
		}

        private async Task<PortalConfigurationInfo> GetPortalConfigurationFromService(string url)
        {
			// The WCF call is synchronous, so it runs on a pool thread to keep the caller's thread
			// free.
			return await Task.Run(() =>
			{
				WS.Entities.PortalConfigurationInfo portalConfigurationInfo = null;
				using (var channelFactory = GetChannelFactory(url))
				{
					var service = channelFactory.CreateChannel();
					portalConfigurationInfo = service.GetPortalConfiguration();
				}

				if (portalConfigurationInfo == null)
					return null;

				// The single portal is wrapped in the same shape Portals.xml deserializes to, with
				// both URLs set to the requested URL.
				return new PortalConfigurationInfo
				{
					Portals = new Portals
					{
						Items = new System.Collections.Generic.List<PortalInfo> {
							new PortalInfo
							{
								// A non-GUID string throws FormatException, which
								// GetPortalConfiguration catches before falling back.
								Guid = new Guid(portalConfigurationInfo.Guid),
								DisplayName = portalConfigurationInfo.DisplayName,
								ConnectionURL=url,
								UpdateURL=url,
								Version=portalConfigurationInfo.Version
							}
						}
					}
				};
			});
        }

		private ChannelFactory<IMiscService> GetChannelFactory(string url)
        {
			var serviceAddress = url.TrimEnd('/').Replace("/prime", "/mobile") + "/MainService.svc/Misc";
			trace.Information($"Getting configuration via ws-api service {url}....");
			// The endpoint configuration name is IMiscService, so the binding comes from the
			// client configuration entry with that name.
			return new ChannelFactory<IMiscService>(
				typeof(IMiscService).Name,
				new EndpointAddress(serviceAddress));
        }

		private async Task<string> GetPortalsXml(string url)
		{
			var fileName = Path.Combine(Directory.GetCurrentDirectory(), PortalsXmlFileName);

			// The old copy is removed before the request, so a failed download leaves no file
			// behind.
			if (File.Exists(fileName))
				File.Delete(fileName);

			var request = WebRequest.CreateHttp($"{url.TrimEnd('/')}/download/{PortalsXmlFileName}");
			request.Timeout = 5000;

			// A failure to add the header is ignored and the request goes ahead without it.
			try { request.Headers.Add("Pragma", "no-cache"); }
			catch { }

			request.UserAgent = UserAgent;
			request.AutomaticDecompression = DecompressionMethods.GZip | DecompressionMethods.Deflate;
			request.ServicePoint.ConnectionLimit = 10;

			using (var responce = await request.GetResponseAsync())
			{
				using (var stream = responce.GetResponseStream())
				using (var fileStream = new FileStream(fileName, FileMode.Create))
				{
					await stream.CopyToAsync(fileStream);
				}
			}

			// The saved file is read back as text only after both streams are closed.
			return File.ReadAllText(fileName);
		}
	}
}
