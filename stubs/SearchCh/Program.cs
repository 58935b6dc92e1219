// Stand-in for the search.ch phone directory API (no such service can be had here): runs the
// server until Enter is pressed or the process is stopped.
// Usage: SearchChStandIn.exe [prefix] [apiKey]   (prefix default http://127.0.0.1:8790/api/)
// The client finds it through SEARCHCH_API_URL=http://127.0.0.1:8790/api/?
using System;
using System.Threading;

namespace SearchChStandIn
{
  public static class Program
  {
    public static int Main(string[] args)
    {
      string prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:8790/api/";
      string key = args.Length > 1 ? args[1] : null;

      using (var server = new SearchChServer(prefix, key))
      {
        server.Start();
        Console.WriteLine("search.ch stand-in listening on " + prefix);
        var stop = new ManualResetEvent(false);
        Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
        if (Console.IsInputRedirected) { stop.WaitOne(); }
        else { Console.ReadLine(); }
      }
      return 0;
    }
  }
}
