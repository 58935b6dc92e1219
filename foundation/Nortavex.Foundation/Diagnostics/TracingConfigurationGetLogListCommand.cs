using System;
using System.Xml.Linq;

namespace Nortavex.Diagnostics
{
    /// <summary>
    /// Asks the receiving session for the list of its log files of a period ("getLogList"; an
    /// empty command name stands for it).
    /// </summary>
    public class TracingConfigurationGetLogListCommand : TracingConfigurationGetCommand
    {
        internal const string Name = "getLogList";

        public TracingConfigurationGetLogListCommand(string commandName, DateTime startTime, DateTime endTime)
            : base(string.IsNullOrEmpty(commandName) ? Name : commandName, startTime, endTime)
        {
        }

        internal TracingConfigurationGetLogListCommand(XElement element)
            : base(element)
        {
        }
    }
}
