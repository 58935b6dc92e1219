namespace Nortavex.Connectivity.Calendar.Importer
{
    /// <summary>
    /// Works calendar exception importer
    /// </summary>
    public interface IWorkCalendarExceptionImporter
    {
        /// <summary>
        /// Import work calendar expections from iCal file
        /// </summary>
        /// <param name="workCalendarId">Target calendar Id</param>
        /// <param name="filePath">iCal file path (*.ics)</param>
        ImportResult ImportWorkCalendarException(long workCalendarId, string filePath);
    }
}
