using System;
using System.Xml.Linq;

namespace Nortavex.Diagnostics
{
    /// <summary>
    /// A tracing request that an administrator sends to another session, as the text of a server
    /// event: <see cref="ToString"/> writes it, <see cref="TracingConfigurationCommandFactory.Parse"/>
    /// reads it back. <see cref="CommandId"/> tells the answers to different requests apart.
    /// </summary>
    public class TracingConfigurationCommand
    {
        internal const string ElementName = "tracingConfigurationCommand";

        public TracingConfigurationCommand(string commandName)
        {
            this.CommandName = commandName;
            this.CommandId = Guid.NewGuid();
        }

        internal TracingConfigurationCommand(XElement element)
        {
            this.CommandName = (string)element.Attribute("name");
            this.CommandId = Guid.Parse((string)element.Attribute("id"));
        }

        public string CommandName { get; }

        public Guid CommandId { get; }

        public override string ToString()
        {
            var element = new XElement(
                ElementName,
                new XAttribute("name", this.CommandName ?? string.Empty),
                new XAttribute("id", this.CommandId));
            this.WriteTo(element);
            return element.ToString(SaveOptions.DisableFormatting);
        }

        internal virtual void WriteTo(XElement element)
        {
        }
    }
}
