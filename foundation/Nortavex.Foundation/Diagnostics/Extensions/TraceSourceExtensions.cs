using System;
using System.Diagnostics;

namespace Nortavex.Diagnostics.Extensions
{
    /// <summary>
    /// Short forms of <see cref="TraceSource.TraceEvent(TraceEventType, int, string)"/>. The digit
    /// in a name is the event id (0 without one). A message with arguments is a composite format;
    /// one without is written as it is. An exception is written after the message.
    /// </summary>
    public static class TraceSourceExtensions
    {
        public static void Error(this TraceSource traceSource, string message, params object[] args)
        {
            Write(traceSource, TraceEventType.Error, 0, null, message, args);
        }

        public static void Error(this TraceSource traceSource, Exception exception, string message, params object[] args)
        {
            Write(traceSource, TraceEventType.Error, 0, exception, message, args);
        }

        /// <summary>
        /// <see cref="Error(TraceSource, Exception, string, object[])"/> with the exception type named.
        /// </summary>
        public static void Error<TException>(this TraceSource traceSource, TException exception, string message, params object[] args)
            where TException : Exception
        {
            Write(traceSource, TraceEventType.Error, 0, exception, message, args);
        }

        public static void Error1(this TraceSource traceSource, string message, params object[] args)
        {
            Write(traceSource, TraceEventType.Error, 1, null, message, args);
        }

        public static void Error1(this TraceSource traceSource, Exception exception, string message, params object[] args)
        {
            Write(traceSource, TraceEventType.Error, 1, exception, message, args);
        }

        public static void Warning(this TraceSource traceSource, string message, params object[] args)
        {
            Write(traceSource, TraceEventType.Warning, 0, null, message, args);
        }

        public static void Warning1(this TraceSource traceSource, string message, params object[] args)
        {
            Write(traceSource, TraceEventType.Warning, 1, null, message, args);
        }

        public static void Information(this TraceSource traceSource, string message, params object[] args)
        {
            Write(traceSource, TraceEventType.Information, 0, null, message, args);
        }

        public static void Information0(this TraceSource traceSource, string message, params object[] args)
        {
            Write(traceSource, TraceEventType.Information, 0, null, message, args);
        }

        public static void Verbose(this TraceSource traceSource, string message, params object[] args)
        {
            Write(traceSource, TraceEventType.Verbose, 0, null, message, args);
        }

        public static void Verbose0(this TraceSource traceSource, string message, params object[] args)
        {
            Write(traceSource, TraceEventType.Verbose, 0, null, message, args);
        }

        /// <summary>
        /// Runs <paramref name="action"/> and writes its duration with the context as a verbose
        /// event. An exception of the action is not caught; nothing is written then.
        /// </summary>
        public static void TraceExecutionTime(this TraceSource traceSource, Action action, LogContextInfo context)
        {
            var stopwatch = Stopwatch.StartNew();
            action();
            stopwatch.Stop();
            Write(traceSource, TraceEventType.Verbose, 0, null, "{0} {1} {2}: {3} ms",
                new object[] { context?.SourceType, context?.Code, context?.EventName, stopwatch.ElapsedMilliseconds });
        }

        private static void Write(TraceSource traceSource, TraceEventType eventType, int id, Exception exception, string message, object[] args)
        {
            if (traceSource == null)
            {
                throw new ArgumentNullException(nameof(traceSource));
            }

            TraceManager.Attach(traceSource);
            if (!traceSource.Switch.ShouldTrace(eventType))
            {
                return;
            }

            string text = args == null || args.Length == 0 ? message : string.Format(message, args);
            if (exception != null)
            {
                text = string.IsNullOrEmpty(text) ? exception.ToString() : text + Environment.NewLine + exception;
            }

            traceSource.TraceEvent(eventType, id, text);
        }
    }
}
