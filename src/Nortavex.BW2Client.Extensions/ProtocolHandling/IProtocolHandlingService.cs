using OblaTec.BW2Browser;
using System;

namespace Nortavex.BW2Client.Extensions.ProtocolHandling
{
    /// <summary>
    /// Handles bookworks uri by interpreting and invoking the specific actions referenced by the uri's
    /// </summary>
    public interface IProtocolHandlingService : IDisposable
    {
        /// <summary>
        /// Runs protocol handling service 
        /// </summary>
        /// <param name="context"><see cref="IApplicationContext"/></param>
        void Run(IApplicationContext context);
    }
}
