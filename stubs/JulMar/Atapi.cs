// Stand-in for JulMar ATAPI (no registry serves it), written from the callers in part 016.
// Called members only. Telephony (TAPI) is a Windows service that Mono/Linux does not have, so
// the manager finds no telephony service and offers no lines: Initialize answers False, and the
// client then runs without a phone provider, as it does on a Windows machine without TAPI.
// Lines and calls keep their state locally (answer, hold, drop) and report each change.
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace JulMar.Atapi
{
    public enum CallState
    {
        Unknown, Idle, Offering, Accepted, Dialtone, Dialing, Ringback, Busy, Connected, Proceeding,
        OnHold, Conferenced, OnHoldPendingConference, OnHoldPendingTransfer, Disconnected
    }

    [Flags]
    public enum CallOrigins { Unknown = 0, Outbound = 1, Internal = 2, External = 4, Inbound = 8 }

    [Flags]
    public enum MediaModes { None = 0, InteractiveVoice = 1, AutomatedVoice = 2, DataModem = 4 }

    /// <summary>
    /// Here the features follow from the call state alone, whereas in JulMar ATAPI they come from
    /// the flags the telephony service reports for each call.
    /// </summary>
    public class CallFeatures
    {
        private readonly TapiCall call;
        internal CallFeatures(TapiCall call) { this.call = call; }
        public bool CanAnswer => call.CallState == CallState.Offering || call.CallState == CallState.Accepted;
        public bool CanDrop => call.CallState != CallState.Idle && call.CallState != CallState.Disconnected;
        public bool CanHold => call.CallState == CallState.Connected;
        public bool CanUnhold => call.CallState == CallState.OnHold;
    }

    public class NewCallEventArgs : EventArgs
    {
        public NewCallEventArgs(TapiCall call) { Call = call; }
        public TapiCall Call { get; }
    }

    public class CallStateEventArgs : EventArgs
    {
        public CallStateEventArgs(TapiCall call, CallState state) { Call = call; CallState = state; }
        public TapiCall Call { get; }
        public CallState CallState { get; }
    }

    public interface ITapiCall : IDisposable
    {
        int Id { get; }
        CallState CallState { get; }
        CallFeatures Features { get; }
        ITapiLine Line { get; }
        IAsyncResult BeginAnswer(AsyncCallback callback, object state);
        void EndAnswer(IAsyncResult ar);
        IAsyncResult BeginDrop(AsyncCallback callback, object state);
        void EndDrop(IAsyncResult ar);
        IAsyncResult BeginHold(AsyncCallback callback, object state);
        void EndHold(IAsyncResult ar);
        IAsyncResult BeginUnhold(AsyncCallback callback, object state);
        void EndUnhold(IAsyncResult ar);
    }

    public interface ITapiLine
    {
        string Name { get; }
        event EventHandler<CallStateEventArgs> CallStateChanged;
        TapiCall MakeCall(string number);
    }

    public class TapiCall : ITapiCall
    {
        private static int lastId;
        private readonly TapiLine line;

        internal TapiCall(TapiLine line, CallState state, CallOrigins origin, string callerId, string calledId)
        {
            this.line = line;
            Id = System.Threading.Interlocked.Increment(ref lastId);
            CallState = state;
            CallOrigin = origin;
            CallerId = callerId;
            CalledId = calledId;
            Features = new CallFeatures(this);
        }

        public int Id { get; }
        public CallState CallState { get; private set; }
        public CallOrigins CallOrigin { get; }
        public string CallerId { get; }
        public string CalledId { get; }
        public CallFeatures Features { get; }
        public ITapiLine Line => line;

        /// <summary>
        /// The stub sets the new state itself on a task and raises CallStateChanged straight away,
        /// whereas the real library sends the request to the telephony service and learns the new
        /// state from its later events; allowed is read when Begin is called, not when the task
        /// runs.
        /// </summary>
        private IAsyncResult Change(CallState next, bool allowed, AsyncCallback callback, object state)
        {
            var task = Task.Factory.StartNew(s =>
            {
                if (!allowed) throw new InvalidOperationException("The call cannot change from " + CallState + " to " + next + ".");
                CallState = next;
                line.OnCallStateChanged(this);
            }, state);
            if (callback != null) task.ContinueWith(t => callback(t));
            return task;
        }

        private static void End(IAsyncResult ar)
        {
            var task = (Task)ar;
            try { task.Wait(); }
            catch (AggregateException ex) { throw ex.InnerException; }
        }

        public IAsyncResult BeginAnswer(AsyncCallback callback, object state) => Change(CallState.Connected, Features.CanAnswer, callback, state);
        public void EndAnswer(IAsyncResult ar) => End(ar);
        public IAsyncResult BeginDrop(AsyncCallback callback, object state) => Change(CallState.Disconnected, Features.CanDrop, callback, state);
        public void EndDrop(IAsyncResult ar) => End(ar);
        public IAsyncResult BeginHold(AsyncCallback callback, object state) => Change(CallState.OnHold, Features.CanHold, callback, state);
        public void EndHold(IAsyncResult ar) => End(ar);
        public IAsyncResult BeginUnhold(AsyncCallback callback, object state) => Change(CallState.Connected, Features.CanUnhold, callback, state);
        public void EndUnhold(IAsyncResult ar) => End(ar);

        public void Dispose()
        {
            if (CallState != CallState.Idle && CallState != CallState.Disconnected)
            {
                CallState = CallState.Idle;
                line.OnCallStateChanged(this);
            }
        }
    }

    public class LineCapabilities
    {
        public bool SupportsVoiceCalls { get; internal set; }
        public MediaModes MediaModes { get; internal set; }
    }

    public class TapiAddress
    {
        public string Address { get; internal set; }
        public string Status { get; internal set; }
    }

    public class TapiLine : ITapiLine
    {
        internal TapiLine(string name)
        {
            Name = name;
            Capabilities = new LineCapabilities { SupportsVoiceCalls = true, MediaModes = MediaModes.InteractiveVoice };
            Addresses = new List<TapiAddress> { new TapiAddress { Address = name, Status = "Idle" } };
        }

        public string Name { get; }
        public LineCapabilities Capabilities { get; }
        public List<TapiAddress> Addresses { get; }
        public bool IsOpen { get; private set; }

        public event EventHandler<NewCallEventArgs> NewCall;
        public event EventHandler<CallStateEventArgs> CallStateChanged;

        /// <summary>
        /// Only the media modes are checked and a flag is set, whereas the real Open asks the
        /// telephony service to open the line.
        /// </summary>
        public void Open(MediaModes modes)
        {
            if ((modes & Capabilities.MediaModes) == 0) throw new ArgumentException("The line does not support the media modes " + modes + ".");
            IsOpen = true;
        }

        /// <summary>
        /// In this stub the call is created in Dialing and stays there, whereas a real call moves
        /// on through the states the service reports.
        /// </summary>
        public TapiCall MakeCall(string number)
        {
            if (!IsOpen) throw new InvalidOperationException("The line " + Name + " is not open.");
            var call = new TapiCall(this, CallState.Dialing, CallOrigins.Outbound, Name, number);
            NewCall?.Invoke(this, new NewCallEventArgs(call));
            OnCallStateChanged(call);
            return call;
        }

        internal void OnCallStateChanged(TapiCall call) => CallStateChanged?.Invoke(this, new CallStateEventArgs(call, call.CallState));
    }

    public class TapiManager
    {
        private readonly List<TapiLine> lines = new List<TapiLine>();

        public TapiManager(string applicationName) { ApplicationName = applicationName; }

        public string ApplicationName { get; }
        public IEnumerable<TapiLine> Lines => lines;

        /// <summary>
        /// Connects to the telephony service. This platform has none, so no line is found and the
        /// answer is False.
        /// </summary>
        public bool Initialize()
        {
            lines.Clear();
            return false;
        }

        public void Shutdown() => lines.Clear();
    }
}
