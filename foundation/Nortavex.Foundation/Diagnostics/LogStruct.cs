using System;
using System.Diagnostics;

namespace Nortavex.Diagnostics
{
    /// <summary>
    /// One trace message kept by <see cref="PortalEventTraceListener"/> until it is written to the
    /// server log.
    /// </summary>
    [Serializable]
    public struct LogStruct
    {
        public DateTime m_Date;
        public TraceEventType m_EventType;
        public string m_Message;

        public LogStruct(DateTime date, TraceEventType eventType, string message)
        {
            this.m_Date = date;
            this.m_EventType = eventType;
            this.m_Message = message;
        }
    }
}
