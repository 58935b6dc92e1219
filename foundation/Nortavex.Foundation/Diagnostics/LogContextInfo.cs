namespace Nortavex.Diagnostics
{
    /// <summary>
    /// Where a traced event comes from: the class, the code of its business object, the event
    /// and an optional message. Written into trace lines as XML (Nortavex.Utils' Serialize).
    /// </summary>
    public class LogContextInfo
    {
        public string SourceType { get; set; }

        public string Code { get; set; }

        public string EventName { get; set; }

        public string Message { get; set; }
    }
}
