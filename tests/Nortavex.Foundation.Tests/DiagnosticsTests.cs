using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Nortavex.Diagnostics;
using Nortavex.Diagnostics.Extensions;
using Xunit;

namespace Nortavex.Foundation.Tests
{
    public class DiagnosticsTests
    {
        [Fact]
        public void ExtensionsWriteTheEventWithItsIdAndException()
        {
            var source = new TraceSource("Tests.Extensions", SourceLevels.All);
            var listener = new PortalEventTraceListener();
            source.Listeners.Add(listener);

            source.Error1(new InvalidOperationException("boom"), "Failed to import {0}", "x.ics");
            source.Information("Token {not a format}");
            source.Verbose0("verbose");

            var messages = listener.GetMessageBuffer();
            Assert.Equal(new[] { TraceEventType.Error, TraceEventType.Information, TraceEventType.Verbose }, messages.Select(m => m.m_EventType).ToArray());
            Assert.StartsWith("Failed to import x.ics" + Environment.NewLine + "System.InvalidOperationException: boom", messages[0].m_Message);
            Assert.Equal("Token {not a format}", messages[1].m_Message);
        }

        [Fact]
        public void MessagesTakenFromTheListenerCanBePutBackInFront()
        {
            var listener = new PortalEventTraceListener();
            listener.TraceEvent(null, "s", TraceEventType.Warning, 1, "first");
            var taken = listener.GetMessageBuffer();
            listener.WriteLine("second");

            listener.PutBackMessageBuffer(taken);

            Assert.Equal(new[] { "first", "second" }, listener.GetMessageBuffer().Select(m => m.m_Message));
            Assert.Empty(listener.GetMessageBuffer());
        }

        [Fact]
        public void SwitchSetByNameTurnsTracingOnAndTheLogsTravelAsArchive()
        {
            string folder = Path.Combine(Path.GetTempPath(), "nvx-trace-" + Guid.NewGuid().ToString("N"));
            string target = Path.Combine(folder, "received");
            try
            {
                TraceManager.RegisterPortal("Demo", folder, "PrimeService");
                var source = new TraceSource("Tests.Switched");
                source.Warning1("not written while the switch is off");

                var command = (TracingConfigurationSetSwitchCommand)TracingConfigurationCommandFactory.Parse(
                    new TracingConfigurationSetSwitchCommand("Tests.Switched", TraceLevel.Warning).ToString());
                TraceManager.SetSwitch(command.SwitchName, command.SwitchLevel);
                source.Warning1("written");
                source.Verbose("below the level");

                Assert.Contains("PrimeService_Demo_", TraceManager.GetExtendedLogsInfo(DateTime.Now.AddHours(-1), DateTime.Now.AddHours(1)));
                using (Stream archive = TraceManager.GetCompressedLogs(DateTime.Now.AddHours(-1), DateTime.Now.AddHours(1)))
                {
                    TraceManager.DecompressLogs(target, archive);
                }

                string log = File.ReadAllText(Directory.GetFiles(target).Single());
                Assert.Contains("written", log);
                Assert.DoesNotContain("not written", log);
                Assert.DoesNotContain("below the level", log);
            }
            finally
            {
                TraceManager.SetSwitch("Tests.Switched", TraceLevel.Off);
                try
                {
                    Directory.Delete(folder, true);
                }
                catch (IOException)
                {
                }
            }
        }

        [Fact]
        public void TracingCommandsAreReadBackAsTheirKind()
        {
            var start = new DateTime(2026, 1, 1, 8, 0, 0);
            var end = start.AddDays(8);
            var getLogs = new TracingConfigurationGetCommand("getLogs", start, end);

            var parsedLogs = (TracingConfigurationGetCommand)TracingConfigurationCommandFactory.Parse(getLogs.ToString());
            var parsedList = TracingConfigurationCommandFactory.Parse(new TracingConfigurationGetLogListCommand("", start, end).ToString());
            var parsedReset = TracingConfigurationCommandFactory.Parse(new TracingConfigurationCommand("resetAllSwitches").ToString());

            Assert.Equal(("getLogs", getLogs.CommandId, start, end), (parsedLogs.CommandName, parsedLogs.CommandId, parsedLogs.StartTime, parsedLogs.EndTime));
            Assert.IsType<TracingConfigurationGetLogListCommand>(parsedList);
            Assert.Equal("getLogList", parsedList.CommandName);
            Assert.Equal("resetAllSwitches", parsedReset.CommandName);
        }
    }
}
