/*
 * Turns the XML text of a tracing command back into the matching command type, choosing the
 * subclass from the element's name attribute and whether it carries a startTime attribute.
 */
using System;
using System.Xml.Linq;

namespace Nortavex.Diagnostics
{
    /// <summary>
    /// Reads a tracing command from the text <see cref="TracingConfigurationCommand.ToString"/>
    /// wrote.
    /// </summary>
    public static class TracingConfigurationCommandFactory
    {
        public static TracingConfigurationCommand Parse(string data)
        {
            XElement element = XElement.Parse(data);
            // Only the local name is compared, so a namespace on the element does not stop it
            // being read.
            if (element.Name.LocalName != TracingConfigurationCommand.ElementName)
            {
                throw new FormatException("Not a tracing configuration command: " + element.Name);
            }

            string name = (string)element.Attribute("name");
            if (name == TracingConfigurationSetSwitchCommand.Name)
            {
                return new TracingConfigurationSetSwitchCommand(element);
            }

            // A startTime attribute means the command carries a period: the name getLogList gives
            // a TracingConfigurationGetLogListCommand, and any other name gives the plain get
            // command.
            if (element.Attribute("startTime") != null)
            {
                return name == TracingConfigurationGetLogListCommand.Name
                    ? new TracingConfigurationGetLogListCommand(element)
                    : new TracingConfigurationGetCommand(element);
            }

            return new TracingConfigurationCommand(element);
        }
    }
}
