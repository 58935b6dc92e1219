using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Threading;
using Nortavex.Business.Job;
using Nortavex.Business.Job.Monitor;
using Nortavex.Connectivity.EShop.PhpepperShop.Tests;
using Xunit;

namespace Nortavex.Business.Tests
{
    /// <summary>
    /// The portal's health check of the database quota, among the registered monitoring services.
    /// </summary>
    public class DatabaseQuotaTests
    {
        [Fact]
        public void SizeInMegabytesIsWithinTheQuotaOnAServerWithAGermanCulture()
        {
            var portal = Program.Join();
            // The quota the portal's registry holds: 3000 MB.
            ((Hashtable)LoggedInPortal.Field(portal, "m_htRegCache"))[Constants.Common.Registry.DBQuote.Guid + ".0"] = "3000";
            // No stored length over the quota; SQL Server reports 2500.50 MB used.
            LoggedInPortal.Rows("Exec sp_spaceused", "database_size", "2500.50 MB");
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                var check = ContainerFactory.GetItem<IEnumerable<IPortalHealthMonitoringService>>().OfType<CheckDatabaseQuotaService>().Single();

                Assert.True(check.Execute());
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }
}
