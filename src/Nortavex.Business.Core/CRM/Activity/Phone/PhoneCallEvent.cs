/*
 * Immutable record of one phone call event: its type, the call id, and the caller and called
 * numbers.
 */
namespace Nortavex.Business.CRM.Activity.Phone;

using System;

public class PhoneCallEvent
{
    public long EventId { get; private set; }

    public PhoneCallEventType EventType { get; private set; }

    public int CallId { get; private set; }

    public string CallerNumber { get; private set; }

    public string CalledNumber { get; private set; }

    public long UserId { get; private set; }

    public DateTime Date { get; private set; }

    /// <summary>
    /// UserId and EventId stay 0 and Date stays DateTime.MinValue when this constructor is used.
    /// </summary>
    public PhoneCallEvent(PhoneCallEventType eventType, int callId, string callerNumber, string calledNumber)
    {
        this.EventType = eventType;
        this.CallId = callId;
        this.CallerNumber = callerNumber;
        this.CalledNumber = calledNumber;
    }

    /// <summary>
    /// Chains to the four-argument constructor first, then fills in the user, the date and the
    /// stored event id.
    /// </summary>
    public PhoneCallEvent(PhoneCallEventType eventType, int callId, string callerNumber, string calledNumber, long userId, DateTime date, long eventId)
        : this(eventType, callId, callerNumber, calledNumber)
    {
        this.UserId = userId;
        this.Date = date;
        this.EventId = eventId;
    }
}
