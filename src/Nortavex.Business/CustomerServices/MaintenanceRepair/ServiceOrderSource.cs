/*
 * Collects the inputs a service order is built from: contract conditions, the maintenance object,
 * the default employee, team, account, contact, subject, optional start and close dates, and three
 * lists. The lists hold product lines, employees and checklist items. They grow only through the
 * Add methods, and the getters expose them read-only.
 */
namespace Nortavex.Business.CustomerServices.MaintenanceRepair
{
    using System;
    using System.Collections.Generic;
    using Nortavex.Business.CRM.Cases;
    using Nortavex.ObjectModel;

    public class ServiceOrderSource
    {
        /// <summary>
        /// The three lists start empty and are never replaced, so the read-only views refer to the
        /// same objects for the instance's whole life.
        /// </summary>
        private readonly List<MaintenanceTaskProductLineData> productLines = new List<MaintenanceTaskProductLineData>();

        private readonly List<ItemUniqueId> employees = new List<ItemUniqueId>();

        private readonly List<MaintenanceTaskChecklistItemData> checklistItems = new List<MaintenanceTaskChecklistItemData>();

        public ContractConditions ContractConditions { get; set; }

        public long MaintenanceObjectId { get; set; }

        public long DefaultEmployeeId { get; set; }

        public long TeamId { get; set; }

        public long AccountId { get; set; }

        public long AccountContactId { get; set; }

        public string Subject { get; set; }

        public DateTime? StartDate { get; set; }

        public DateTime? CloseDate { get; set; }

        /// <summary>
        /// These return the live lists, so later Add calls also appear in views already handed out.
        /// </summary>
        public IReadOnlyList<MaintenanceTaskProductLineData> ProductLines => this.productLines;

        public IReadOnlyList<ItemUniqueId> Employees => this.employees;

        public IReadOnlyList<MaintenanceTaskChecklistItemData> ChecklistItems => this.checklistItems;

        public void AddProductLine(MaintenanceTaskProductLineData item)
        {
            this.productLines.Add(item);
        }

        /// <summary>
        /// Items are appended in the given order. Nothing here removes duplicates or checks for
        /// null entries, and AddRange throws ArgumentNullException on a null collection.
        /// </summary>
        public void AddProductLines(IEnumerable<MaintenanceTaskProductLineData> collection)
        {
            this.productLines.AddRange(collection);
        }

        public void AddEmployee(ItemUniqueId uniqueId)
        {
            this.employees.Add(uniqueId);
        }

        public void AddEmployees(IEnumerable<ItemUniqueId> uniqueIds)
        {
            this.employees.AddRange(uniqueIds);
        }

        public void AddChecklistItem(MaintenanceTaskChecklistItemData checklistItem)
        {
            this.checklistItems.Add(checklistItem);
        }

        public void AddChecklistItems(IEnumerable<MaintenanceTaskChecklistItemData> checklistItems)
        {
            this.checklistItems.AddRange(checklistItems);
        }
    }
}
