using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace Nortavex.Diagnostics
{
    /// <summary>
    /// A trace listener that keeps the messages it receives, stamped with their time and event
    /// type, until the client takes them (<see cref="GetMessageBuffer"/>) to write them to the
    /// server log with its next script; messages that could not be sent are put back.
    /// </summary>
    public class PortalEventTraceListener : TraceListener
    {
        private readonly object sync = new object();
        private List<LogStruct> buffer = new List<LogStruct>();
        private string pendingLine = string.Empty;

        public PortalEventTraceListener()
        {
        }

        public PortalEventTraceListener(string name)
            : base(name)
        {
        }

        /// <summary>
        /// Takes the messages kept so far; the listener starts a new buffer.
        /// </summary>
        public List<LogStruct> GetMessageBuffer()
        {
            lock (this.sync)
            {
                List<LogStruct> taken = this.buffer;
                this.buffer = new List<LogStruct>();
                return taken;
            }
        }

        /// <summary>
        /// Puts messages taken earlier back in front of the ones that arrived since.
        /// </summary>
        public void PutBackMessageBuffer(IEnumerable<LogStruct> messages)
        {
            if (messages == null)
            {
                return;
            }

            lock (this.sync)
            {
                this.buffer.InsertRange(0, messages);
            }
        }

        public override void TraceEvent(TraceEventCache eventCache, string source, TraceEventType eventType, int id, string message)
        {
            if (this.Filter != null && !this.Filter.ShouldTrace(eventCache, source, eventType, id, message, null, null, null))
            {
                return;
            }

            this.Add(eventType, message);
        }

        public override void TraceEvent(TraceEventCache eventCache, string source, TraceEventType eventType, int id, string format, params object[] args)
        {
            if (this.Filter != null && !this.Filter.ShouldTrace(eventCache, source, eventType, id, format, args, null, null))
            {
                return;
            }

            this.Add(eventType, args == null || args.Length == 0 ? format : string.Format(format, args));
        }

        public override void Write(string message)
        {
            lock (this.sync)
            {
                this.pendingLine += message;
            }
        }

        public override void WriteLine(string message)
        {
            string line;
            lock (this.sync)
            {
                line = this.pendingLine + message;
                this.pendingLine = string.Empty;
            }

            this.Add(TraceEventType.Information, line);
        }

        private void Add(TraceEventType eventType, string message)
        {
            lock (this.sync)
            {
                this.buffer.Add(new LogStruct(DateTime.Now, eventType, message));
            }
        }
    }
}
