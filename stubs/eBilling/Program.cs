// Stand-in for the e-bill service providers (SixPaynet DWS, PostFinance; no such service can be
// had here): runs the server until Enter is pressed or the process is stopped.
// Usage: EBillingStandIn.exe [prefix] [user] [password] [billerId] [receivers]
//   prefix    default http://127.0.0.1:8795/ ; SixPaynet at <prefix>dws, PostFinance at
//             <prefix>postfinance/upload and <prefix>postfinance/download
//   user, password  the account both services accept (default biller / secret)
//   billerId  the PostFinance biller (default 41010000000000001)
//   receivers comma-separated receiver ids (SixPaynet Pids, PostFinance eBill accounts) that
//             take invoices (default 41100000000000001)
using System;
using System.Threading;

namespace EBillingStandIn
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string prefix = args.Length > 0 ? args[0] : "http://127.0.0.1:8795/";
            string user = args.Length > 1 ? args[1] : "biller";
            string password = args.Length > 2 ? args[2] : "secret";
            string billerId = args.Length > 3 ? args[3] : "41010000000000001";
            string[] receivers = (args.Length > 4 ? args[4] : "41100000000000001").Split(',');

            using (var server = new EBillingServer(prefix,
                new SixPaynetNetwork(user, password, receivers),
                new PostFinanceNetwork(user, password, billerId, receivers)))
            {
                server.Start();
                Console.WriteLine("e-bill stand-in listening on " + prefix);
                var stop = new ManualResetEvent(false);
                Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
                if (Console.IsInputRedirected) { stop.WaitOne(); }
                else { Console.ReadLine(); }
            }
            return 0;
        }
    }
}
