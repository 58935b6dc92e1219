/*
 * Runs a small HTTP server for tests on a loopback port chosen at construction. The constructor
 * gets a free port from the OS through a throwaway TcpListener, registers the matching prefix and
 * starts a background loop that answers each request from the given path-to-text map and records
 * its path. Dispose closes the listener, which ends that loop.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;

namespace Nortavex.PrimeUpdate.Tests
{
    /// <summary>
    /// Serves fixed texts by path on a free 127.0.0.1 port; other paths get 404. Records the
    /// paths asked for.
    /// </summary>
    internal sealed class LocalHttpServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly IDictionary<string, string> files;

        public LocalHttpServer(IDictionary<string, string> files)
        {
            this.files = files;
            // Port 0 lets the OS pick an unused port; the probe is stopped at once so HttpListener
            // can bind the same number.
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            var port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            BaseUrl = $"http://127.0.0.1:{port}/";
            listener.Prefixes.Add(BaseUrl);
            listener.Start();
            // The loop runs unobserved on the thread pool, so the constructor returns as soon as
            // the listener has started.
            Task.Run(Serve);
        }

        public string BaseUrl { get; }

        public List<string> Requests { get; } = new List<string>();

        private async Task Serve()
        {
            while (listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = await listener.GetContextAsync();
                }
                catch (Exception)
                {
                    // GetContextAsync throws once Close has stopped the listener, and that
                    // exception is the loop's way out.
                    return;
                }

                var path = context.Request.Url.AbsolutePath;
                // Requests is filled from the serving loop, hence the lock; a reader on the test
                // thread can take the same lock.
                lock (Requests)
                {
                    Requests.Add(path);
                }

                // Keys are matched against the URL's absolute path, so they carry the leading
                // slash, as in "/updater/version.txt".
                if (files.TryGetValue(path, out var text))
                {
                    var body = Encoding.UTF8.GetBytes(text);
                    context.Response.ContentLength64 = body.Length;
                    context.Response.OutputStream.Write(body, 0, body.Length);
                }
                else
                {
                    context.Response.StatusCode = 404;
                }

                // Closing the response sends it; a 404 goes out with an empty body.
                context.Response.Close();
            }
        }

        public void Dispose()
        {
            listener.Close();
        }
    }
}
