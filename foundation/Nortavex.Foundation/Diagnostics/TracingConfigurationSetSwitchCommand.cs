/*
 * Carries a trace switch's name and level in the setTraceSwitch command, writing them as
 * switchName and switchLevel attributes and reading them back in the element constructor.
 */
using System.Diagnostics;
using System.Xml.Linq;

namespace Nortavex.Diagnostics
{
    /// <summary>
    /// Sets the level of a trace switch in the receiving session.
    /// </summary>
    public class TracingConfigurationSetSwitchCommand : TracingConfigurationCommand
    {
        internal const string Name = "setTraceSwitch";

        public TracingConfigurationSetSwitchCommand(string switchName, TraceLevel switchLevel)
            : base(Name)
        {
            this.SwitchName = switchName;
            this.SwitchLevel = switchLevel;
        }

        internal TracingConfigurationSetSwitchCommand(XElement element)
            : base(element)
        {
            this.SwitchName = (string)element.Attribute("switchName");
            // Enum.Parse takes the level name WriteTo wrote, such as Verbose; the match is
            // case-sensitive, and an unknown name throws.
            this.SwitchLevel = (TraceLevel)System.Enum.Parse(typeof(TraceLevel), (string)element.Attribute("switchLevel"));
        }

        public string SwitchName { get; }

        public TraceLevel SwitchLevel { get; }

        internal override void WriteTo(XElement element)
        {
            // A null switch name is written as empty, so it reads back as an empty string, not
            // null.
            element.Add(new XAttribute("switchName", this.SwitchName ?? string.Empty), new XAttribute("switchLevel", this.SwitchLevel));
        }
    }
}
