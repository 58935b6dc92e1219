/*
 * Counts document data rows older than seven days whose document GUID matches no row in the
 * documents table. The check fails and logs trace event 1012 with that count when any such rows
 * exist.
 */
using System.Diagnostics;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Business.Job.Monitor
{
    public class CheckOrphanDocumentData : IPortalHealthMonitoringService
    {
        private readonly Portal portal;
        private readonly TraceSource trace = new TraceSource("Portal.Service");

        public CheckOrphanDocumentData(Portal portal)
        {
            this.portal = portal;
        }

        public bool Execute()
        {
            var query = @"
SELECT COUNT(*)
FROM terpDocumentsData
WHERE DocumentData_Date < DATEADD(DAY, -7, GETDATE())
AND NOT EXISTS (SELECT Document_ID FROM terpDocuments WHERE Document_Guid=DocumentData_Document_Guid)";

            var table = portal.GetTableNoCacheUpdate(query);
            // A COUNT(*) query returns one row, so this guard only matters if the table comes back
            // empty, which is treated as healthy.
            if (table.RowCount == 0)
            {
                return true;
            }
            var count = table.GetValueAsInt32(0, 0);

            if (count == 0)
            {
                return true;
            }

            trace.TraceEvent(TraceEventType.Error, 1012,
                $"Found {count} orphan document data items older than 7 days");

            return false;
        }
    }
}
