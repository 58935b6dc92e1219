/*
 * Plain data holder for one maintenance task checklist item: related task, service, flag and
 * priority ids, plus a name and a status.
 */
namespace Nortavex.Business.CRM.Cases;

public class MaintenanceTaskChecklistItemData
{
    public long MaintenanceTaskId { get; set; }
    public long MaintenanceServiceId { get; set; }
    public long FlagDimensionId { get; set; }
    public long PriorityDimensionId { get; set; }
    public string Name { get; set; }
    public ChecklistItemStatus Status { get; set; }
}
