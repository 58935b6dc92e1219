namespace Nortavex.Business.CRM.Activity.Phone
{
    /// <summary>
    ///  Must be in shared code between server side and client side (activity client and nortavex)
    /// </summary>
    public enum PhoneCallEventType : byte
    {
        /// <summary>
        /// The values are stored as a byte and shared with clients, so the member order must not
        /// change.
        /// </summary>
        Received,
        Taken,
        Rejected,
        Missed,
        Disconnected
    }
}
