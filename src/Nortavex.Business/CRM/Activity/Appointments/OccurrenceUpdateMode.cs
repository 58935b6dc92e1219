/*
 * The scope of an occurrence change: one occurrence, it and later ones, or the whole recurrence.
 */
namespace Nortavex.Business.CRM.Activity.Appointments
{
    public enum OccurrenceUpdateMode
    {
        Occurrence,
        ThisAndFutureOccurrences,
        Recurrence
    }
}
