/*
 * Writes calendar data to a file path from export settings, returning an int, or from an item's
 * unique id, or from separate appointment fields.
 */
using Nortavex.ObjectModel;

namespace Nortavex.Business.CRM.Activity
{
    public interface ICalendarExporter
    {
        int Export(CalendarExportSettings settings, string filePath);
        void Export(ItemUniqueId uniqueId, string method, string filePath);
        void Export(string subject, System.DateTime startDate, System.DateTime endDate, string location, string iCalUid, string method, string filePath);
    }
}
