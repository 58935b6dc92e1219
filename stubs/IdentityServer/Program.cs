// Stand-in for the Microsoft identity platform (no such server can be had here): starts the
// IdentityServer on 127.0.0.1 until Ctrl+C.
// Usage: mono IdentityServerStandIn.exe [--port N] --user NAME:PASSWORD [--user ...]
using System;
using System.Threading;

namespace StandIn.IdentityServer
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int port = 0;
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                if (args[i] == "--port")
                {
                    port = int.Parse(args[i + 1]);
                }
            }

            using (var stop = new ManualResetEvent(false))
            using (var server = new IdentityServer(port))
            {
                for (int i = 0; i + 1 < args.Length; i += 2)
                {
                    if (args[i] == "--user")
                    {
                        string[] user = args[i + 1].Split(new[] { ':' }, 2);
                        server.AddUser(user[0], user.Length > 1 ? user[1] : string.Empty);
                    }
                }
                server.Start();
                Console.WriteLine($"Identity server stand-in listening; authority URL: {server.BaseUrl}tfp/standin/signin/");
                Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
                stop.WaitOne();
            }
            return 0;
        }
    }
}
