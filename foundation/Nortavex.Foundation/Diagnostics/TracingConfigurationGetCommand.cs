/*
 * Carries a period from StartTime to EndTime with a tracing command, writing it into the command's
 * XML element as startTime and endTime attributes and reading it back from them.
 */
using System;
using System.Xml;
using System.Xml.Linq;

namespace Nortavex.Diagnostics
{
    /// <summary>
    /// Asks the receiving session for its logs of a period ("getLogs": the log files themselves).
    /// </summary>
    public class TracingConfigurationGetCommand : TracingConfigurationCommand
    {
        public TracingConfigurationGetCommand(string commandName, DateTime startTime, DateTime endTime)
            : base(commandName)
        {
            this.StartTime = startTime;
            this.EndTime = endTime;
        }

        internal TracingConfigurationGetCommand(XElement element)
            : base(element)
        {
            // RoundtripKind keeps each time's DateTimeKind (Utc, Local or Unspecified) as WriteTo
            // wrote it.
            this.StartTime = XmlConvert.ToDateTime((string)element.Attribute("startTime"), XmlDateTimeSerializationMode.RoundtripKind);
            this.EndTime = XmlConvert.ToDateTime((string)element.Attribute("endTime"), XmlDateTimeSerializationMode.RoundtripKind);
        }

        public DateTime StartTime { get; }

        public DateTime EndTime { get; }

        internal override void WriteTo(XElement element)
        {
            // The factory recognises a get command by the startTime attribute written here, so
            // without it the text would read back as a plain command.
            element.Add(
                new XAttribute("startTime", XmlConvert.ToString(this.StartTime, XmlDateTimeSerializationMode.RoundtripKind)),
                new XAttribute("endTime", XmlConvert.ToString(this.EndTime, XmlDateTimeSerializationMode.RoundtripKind)));
        }
    }
}
