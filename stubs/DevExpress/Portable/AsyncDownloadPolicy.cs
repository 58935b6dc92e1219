// Stand-in for DevExpress.Portable.AsyncDownloadPolicy (no registry serves DevExpress): how the
// document components download images from HTTP(S) links: CreateHttpClient makes the client and
// lets the ConfigureHttpClient handlers set it up (headers, timeouts).
using System;
using System.Net.Http;

namespace DevExpress.Portable
{
    public static class AsyncDownloadPolicy
    {
        public static event EventHandler<ConfigureHttpClientEventArgs> ConfigureHttpClient;

        public static HttpClient CreateHttpClient()
        {
            var client = new HttpClient();
            ConfigureHttpClient?.Invoke(null, new ConfigureHttpClientEventArgs(client));
            return client;
        }

        public class ConfigureHttpClientEventArgs : EventArgs
        {
            public ConfigureHttpClientEventArgs(HttpClient client)
            {
                Client = client;
            }

            public HttpClient Client { get; }
        }
    }
}
