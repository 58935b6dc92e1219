using System;

namespace Nortavex.Diagnostics
{
    /// <summary>
    /// The performance counters a service publishes under a category, one instance per service.
    /// The client creates them when a service starts and disposes them when it stops; no caller
    /// reads a counter, so none is published.
    /// </summary>
    public class PerformanceCounters : IDisposable
    {
        public PerformanceCounters(string categoryName, string instanceName)
        {
        }

        public void Dispose()
        {
        }
    }
}
