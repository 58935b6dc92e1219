/*
 * Serializable update settings: whether to close user sessions, plus wait budgets in seconds for
 * sessions, server restart and service restart.
 */
using System;

namespace Nortavex.PrimeUpdate.Services
{
    [Serializable]
    public class UpdateDataInfo
    {
        public bool IsCloseUserSessions { get; set; }

        public int WaitSecondsForUserToCloseSessions { get; set; }

        public int WaitSecondsForServerRestart { get; set; }
        public int WaitSecondsForServiceRestart { get; set; }
    }
}
