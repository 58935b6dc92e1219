/*
 * Entry point that allows one running instance through a named mutex, sets up WinForms rendering
 * and runs Startup until the main form closes.
 */
using System;
using System.Threading;
using System.Windows.Forms;

namespace Nortavex.Prime.AdminConsole
{
    static class Program
    {
        private static Mutex mutex = new Mutex(true, "Nortavex.Prime.AdminConsole");

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // A zero timeout fails at once when another process holds the mutex, so a second
            // instance only shows a message.
            if (!mutex.WaitOne(TimeSpan.Zero, true))
            {
                MessageBox.Show(Properties.Resources.OnlyOneInstanceText);
                return;
            }
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Startup.Run();
            mutex.ReleaseMutex();

            Environment.Exit(-1);
        }
    }
}
