/*
 * Runs an action and logs any exception to a TraceSource as an error under the given action name,
 * so the exception does not propagate.
 */
using System;
using System.Diagnostics;
using System.Threading.Tasks;

using Nortavex.Diagnostics.Extensions;

namespace Nortavex.BW2Client.Extensions
{
    public static class TraceExtensions
    {
        public static void ExecuteWithTrace(this TraceSource source, Action action, string actionName = null)
        {
            try
            {
                action();
            }
            catch (Exception e)
            {
                source.Error(e, actionName);
            }
        }

        /// <summary>
        /// Catches both an exception thrown while starting the action and a faulted or cancelled
        /// returned task.
        /// </summary>
        public static async Task ExecuteWithTraceAsync(this TraceSource source, Func<Task> action, string actionName = null)
        {
            try
            {
                await action();
            }
            catch (Exception e)
            {
                source.Error(e, actionName);
            }
        }

    }
}
