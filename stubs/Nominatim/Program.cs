// Stand-in for the Nominatim geocoding service (no such service can be had here): runs the server
// until Enter is pressed or the process is stopped.
// Usage: NominatimStandIn.exe [prefix]   (prefix default http://127.0.0.1:8791/)
// The client finds it through NOMINATIM_SEARCH_URL=http://127.0.0.1:8791/search
using System;
using System.Threading;

namespace NominatimStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:8791/";
            using (var server = new NominatimServer(prefix))
            {
                server.Start();
                Console.WriteLine("Nominatim stand-in listening on " + prefix);
                var stop = new ManualResetEvent(false);
                Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
                if (Console.IsInputRedirected) { stop.WaitOne(); }
                else { Console.ReadLine(); }
            }
            return 0;
        }
    }
}
