// Stand-in for DevExpress (no registry serves it): the URI services of the document export and
// import: where pictures and style sheets of exported HTML go, and where pictures of imported
// HTML come from.
using System.Collections.Generic;
using System.IO;
using DevExpress.Office.Utils;

namespace DevExpress.Office.Services
{
	public interface IUriProvider
	{
		string CreateCssUri(string rootUri, string styleText, string relativeUri);
		string CreateImageUri(string rootUri, OfficeImage image, string relativeUri);
	}

	public interface IUriStreamProvider
	{
		Stream GetStream(string uri);
	}

	public interface IUriStreamService
	{
		void RegisterProvider(IUriStreamProvider provider);
		void UnregisterProvider(IUriStreamProvider provider);
		Stream GetStream(string uri);
	}

	/// <summary>
	/// Asks the registered providers, the last registered first, then downloads web addresses (with
	/// the client AsyncDownloadPolicy sets up) and reads local files.
	/// </summary>
	public class UriStreamService : IUriStreamService
	{
		private readonly List<IUriStreamProvider> providers = new List<IUriStreamProvider>();

		public void RegisterProvider(IUriStreamProvider provider) => providers.Insert(0, provider);

		public void UnregisterProvider(IUriStreamProvider provider) => providers.Remove(provider);

		public Stream GetStream(string uri)
		{
			foreach (var provider in providers)
			{
				var stream = provider.GetStream(uri);
				if (stream != null)
					return stream;
			}
			if (System.Uri.TryCreate(uri, System.UriKind.Absolute, out var address) && (address.Scheme == System.Uri.UriSchemeHttp || address.Scheme == System.Uri.UriSchemeHttps))
				return Download(address);
			string path = uri;
			if (uri.StartsWith("file:", System.StringComparison.OrdinalIgnoreCase) && address != null)
				path = address.LocalPath;
			try
			{
				return File.Exists(path) ? File.OpenRead(path) : null;
			}
			catch (System.ArgumentException)
			{
				return null;
			}
		}

		private static Stream Download(System.Uri address)
		{
			try
			{
				using (var client = Portable.AsyncDownloadPolicy.CreateHttpClient())
					return new MemoryStream(client.GetByteArrayAsync(address).GetAwaiter().GetResult());
			}
			catch (System.Net.Http.HttpRequestException)
			{
				return null;
			}
			catch (System.Threading.Tasks.TaskCanceledException)
			{
				return null;
			}
		}
	}
}
