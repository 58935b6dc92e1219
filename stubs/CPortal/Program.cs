// Stand-in for the customer portal's REST API (no such server can be had here): runs the server
// until Enter is pressed or the process is stopped.
// Usage: CPortalStandIn.exe [prefix] [token]   (prefix default http://127.0.0.1:8792/)
// The client finds it through the portal setting that fills CPortalConnectionSettings.BaseUrl.
using System;
using System.Threading;

namespace CPortalStandIn
{
  public static class Program
  {
    public static int Main(string[] args)
    {
      string prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:8792/";
      string token = args.Length > 1 ? args[1] : null;

      using (var server = new CPortalServer(prefix, token))
      {
        server.Start();
        Console.WriteLine("customer portal stand-in listening on " + prefix);
        var stop = new ManualResetEvent(false);
        Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
        if (Console.IsInputRedirected) { stop.WaitOne(); }
        else { Console.ReadLine(); }
      }
      return 0;
    }
  }
}
