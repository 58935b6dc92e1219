/*
 * Turns a recurrence pattern into text, either as a plain string or as a localizable message,
 * optionally without its time interval.
 */
using Nortavex.Business.Recurrence;

namespace Nortavex.Business.CRM.Activity.Appointments
{
    public interface IRecurrenceTranslationService
    {
        string GetText(Recurrence.Recurrence recurrence);
        LocalizableMessage GetLocalizableText(Recurrence.Recurrence recurrence);
        LocalizableMessage GetLocalizableTextWithoutTimeInterval(Recurrence.Recurrence recurrence);
    }
}
