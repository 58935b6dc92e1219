/*
 * Holds the HTTP client and OpenApiClient used to reach CPortal, both built from the settings and
 * time service. When BaseUrl is null or empty, neither is created: IsConfigured then reports false
 * and Client throws InvalidOperationException. Dispose releases only the HttpClient.
 */
using OblaTec.BW2Browser.Transport;
using System;
using System.Net.Http;

namespace Nortavex.CPortalIntegration
{
    internal sealed class CPortalConnection : ICPortalConnection, IDisposable
    {
        private readonly HttpClient httpClient;

        private readonly OpenApiClient client;

        public CPortalConnection(CPortalConnectionSettings settings, ITimeService timeService)
        {
            if (string.IsNullOrEmpty(settings.BaseUrl))
            {
                // The early return leaves both fields null, and Dispose copes with that through
                // its null-conditional call.
                return;
            }

            httpClient = new HttpClient();

            client = new OpenApiClient(settings, httpClient, timeService);
        }

        public OpenApiClient Client
        {
            get
            {
                return client ?? throw new InvalidOperationException("Connection to CPortal is not configured");
            }
        }

        public bool IsConfigured
        {
            get { return client != null; }
        }

        public void Dispose()
        {
            httpClient?.Dispose();
        }
    }
}
