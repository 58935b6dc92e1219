namespace Nortavex.WS.Entities
{
    /// <summary>
    /// Kind of an appointment; every kind but Default belongs to a recurrence.
    /// </summary>
    public enum AppointmentType
    {
        Default = 0,
    }
}
