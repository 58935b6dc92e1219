using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Nortavex.Prime.AdminConsole.Models
{
    /// <summary>
    /// View model for Main Window in Primeupdate.AdminConsole application.
    /// </summary>
    public class HomeViewModel
    {
        /// <summary>
        /// Gets or sets window title callback.
        /// </summary>
        public Func<HomeViewModel, Task<string>> GetTitleTask { get; set; }

        /// <summary>
        /// Gets or sets check version callback.
        /// </summary>
        public Func<HomeViewModel, Task> CheckVersionTask { get; set; }

        /// <summary>
        /// Gets or sets clear new versions callback.
        /// </summary>
        public Func<Task> ClearNewVersionsTask { get; set; }

        /// <summary>
        /// Gets or sets update Portal URL callback.
        /// </summary>
        public Func<HomeViewModel, Task> UpdatePortalTask { get; set; }

        /// <summary>
        /// Gets or sets check portal connection.
        /// </summary>
        public Func<HomeViewModel, Task<bool>> CheckPortalConnectionTask { get; set; }

        /// <summary>
        /// Gets or sets reset portal url.
        /// </summary>
        public Func<HomeViewModel, Task> ResetPortalUrlTask { get; set; }

        /// <summary>
        /// Gets or sets about task.
        /// </summary>
        public Func<Task> AboutTask { get; set; }

        /// <summary>
        /// Gets or sets credentials name.
        /// </summary>
        public string User { get; set; }

        /// <summary>
        /// Gets or sets password.
        /// </summary>
        public string Password { get; set; }

        /// <summary>
        /// Gets or sets seconds reserved for the user to close its work sessions before Prime starts.
        /// </summary>
        public int WaitSecondsForUserToCloseSessions { get; set; }

        /// <summary>
        /// Gets or sets seconds reserved for IIS to start after Prime server has started.
        /// </summary>
        public int WaitSecondsForServerRestart { get; set; }

        /// <summary>
        /// Gets or sets seconds for automatic service restart.
        /// </summary>
        public int WaitSecondsForServiceRestart { get; set; }

        /// <summary>
        /// Gets or sets auto check time.
        /// </summary>
        public TimeSpan AutoCheckVersionTime { get; set; }

        /// <summary>
        /// Gets or set current version.
        /// </summary>
        public string CurrentVersion { get; set; }

        /// <summary>
        /// Gets or set version items.
        /// </summary>
        public ICollection<string> VersionItems { get; set; }

        /// <summary>
        /// Gets or sets cportal distributive name.
        /// </summary>
        public string CportalDistributive { get; set; }

        /// <summary>
        /// Gets or sets flag to indicate that there is a new version for updater.
        /// </summary>
        public bool HasNewVersionForUpdater { get; set; }

        /// <summary>
        /// Gets or sets a flag to indicate that there are local versions.
        /// </summary>
        public bool HasLocalVersions { get; set; }

        /// <summary>
        /// Gets or sets URI for prime updater version.
        /// </summary>
        public string PrimeUpdaterVersionUri { get; set; }
    }
}
