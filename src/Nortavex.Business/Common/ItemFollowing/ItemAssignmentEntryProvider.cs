/*
 * Lists which person-reference properties of which business objects can raise item assignment
 * events, as a fixed table of ItemAssignmentEntry values. The table is grouped by area: accounts,
 * activities, customer services, projects, purchase and sales. Each entry names a business object
 * ID, a property name and a second name, which equals the property name except in the
 * controlling-personnel entries of rental notes and sales documents, where it is salesby. An
 * object appears once per property, and one property can be shared by several objects. A set of
 * distinct object IDs is derived once to answer whether an object supports assignment events;
 * GetEntries hands out the table itself.
 */
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Common.ItemFollowing
{
    using Accounts = Nortavex.Business.Constants.Accounts.Objects;
    using Activities = Nortavex.Business.Constants.Activities.Objects;
    using CustomerServices = Nortavex.Business.Constants.CustomerServices.Objects;
    using Projects = Nortavex.Business.Constants.Projects.Objects;
    using Purchase = Nortavex.Business.Constants.Purchase.Objects;
    using Sales = Nortavex.Business.Constants.Sales.Objects;

    /// <summary>
    /// Has no instance state, so every instance shares the same static table and set.
    /// </summary>
    public class ItemAssignmentEntryProvider : IItemAssignmentEntryProvider
    {
        /// <summary>
        /// Holds 44 entries, built once at type initialization. Opportunity lists
        /// Project_Controlling_Personnel_ID but neither Project_Personnel_ID nor
        /// Project_Coach_Personnel_ID, unlike Project and ConstructionProject.
        /// Activity_AssignedTo_Personnel_ID is shared by appointments, tasks, emails and telephone
        /// calls. Each purchase document has only PurchaseDocument_Personnel_ID.
        /// </summary>
        private static readonly IList<ItemAssignmentEntry> entries = new List<ItemAssignmentEntry>
        {
            // account
            new ItemAssignmentEntry(Accounts.Account.Id,"Account_Sales_Personnel_ID", "Account_Sales_Personnel_ID"),
            new ItemAssignmentEntry(Accounts.Account.Id, "Account_Support_Personnel_ID", "Account_Support_Personnel_ID"),
            new ItemAssignmentEntry(Accounts.Account.Id, "Account_Purchase_Personnel_ID", "Account_Purchase_Personnel_ID"),
            new ItemAssignmentEntry(Accounts.Account.Id, "Account_Purchase_Support_Personnel_ID", "Account_Purchase_Support_Personnel_ID"),

            // activity
            new ItemAssignmentEntry(Activities.Appointment.Id, "Activity_AssignedTo_Personnel_ID", "Activity_AssignedTo_Personnel_ID"),

            new ItemAssignmentEntry(Activities.Task.Id, "Activity_AssignedTo_Personnel_ID", "Activity_AssignedTo_Personnel_ID"),
            new ItemAssignmentEntry(Activities.Task.Id, "Activity_Personnel_ID", "Activity_Personnel_ID"),

            new ItemAssignmentEntry(Activities.Email.Id, "Activity_AssignedTo_Personnel_ID", "Activity_AssignedTo_Personnel_ID"),
            new ItemAssignmentEntry(Activities.Email.Id, "Activity_Personnel_ID", "Activity_Personnel_ID"),

            new ItemAssignmentEntry(Activities.TelephoneCall.Id, "Activity_AssignedTo_Personnel_ID", "Activity_AssignedTo_Personnel_ID"),
            new ItemAssignmentEntry(Activities.TelephoneCall.Id, "Activity_Personnel_ID", "Activity_Personnel_ID"),

            new ItemAssignmentEntry(Activities.Question.Id, "Question_Assignee_Personnel_ID", "Question_Assignee_Personnel_ID"),

            // customer services
            new ItemAssignmentEntry(CustomerServices.ChangeRequest.Id, "Case_AssignedTo_Personnel_ID", "Case_AssignedTo_Personnel_ID"),

            new ItemAssignmentEntry(CustomerServices.RentalNote.Id, "SalesDocument_Personnel_ID", "SalesDocument_Personnel_ID"),
            new ItemAssignmentEntry(CustomerServices.RentalNote.Id, "SalesDocument_Controlling_Personnel_ID", "salesby"),      // hardwired schema fieldname salesby

            new ItemAssignmentEntry(CustomerServices.SupportRequest.Id, "Case_AssignedTo_Personnel_ID", "Case_AssignedTo_Personnel_ID"),

            // projects
            new ItemAssignmentEntry(Projects.ConstructionProject.Id, "Project_Personnel_ID", "Project_Personnel_ID"),
            new ItemAssignmentEntry(Projects.ConstructionProject.Id, "Project_Coach_Personnel_ID", "Project_Coach_Personnel_ID"),
            new ItemAssignmentEntry(Projects.ConstructionProject.Id, "Project_Execution_Personnel_ID", "Project_Execution_Personnel_ID"),
            new ItemAssignmentEntry(Projects.ConstructionProject.Id, "Project_Assistent_Personnel_ID", "Project_Assistent_Personnel_ID"),

            new ItemAssignmentEntry(Projects.Opportunity.Id, "Project_Execution_Personnel_ID", "Project_Execution_Personnel_ID"),
            new ItemAssignmentEntry(Projects.Opportunity.Id, "Project_Assistent_Personnel_ID", "Project_Assistent_Personnel_ID"),
            new ItemAssignmentEntry(Projects.Opportunity.Id, "Project_Controlling_Personnel_ID", "Project_Controlling_Personnel_ID"),

            new ItemAssignmentEntry(Projects.Project.Id, "Project_Personnel_ID", "Project_Personnel_ID"),
            new ItemAssignmentEntry(Projects.Project.Id, "Project_Coach_Personnel_ID", "Project_Coach_Personnel_ID"),
            new ItemAssignmentEntry(Projects.Project.Id, "Project_Execution_Personnel_ID", "Project_Execution_Personnel_ID"),
            new ItemAssignmentEntry(Projects.Project.Id, "Project_Assistent_Personnel_ID", "Project_Assistent_Personnel_ID"),

            // purchase
            new ItemAssignmentEntry(Purchase.Invoice.Id, "PurchaseDocument_Personnel_ID", "PurchaseDocument_Personnel_ID"),

            new ItemAssignmentEntry(Purchase.Order.Id, "PurchaseDocument_Personnel_ID", "PurchaseDocument_Personnel_ID"),

            new ItemAssignmentEntry(Purchase.RequestForQuotation.Id, "PurchaseDocument_Personnel_ID", "PurchaseDocument_Personnel_ID"),

            // sales
            new ItemAssignmentEntry(Sales.Contract.Id,  "SalesDocument_Personnel_ID", "SalesDocument_Personnel_ID"),
            new ItemAssignmentEntry(Sales.Contract.Id,  "SalesDocument_Controlling_Personnel_ID", "salesby"),  // hardwired schema fieldname salesby

            new ItemAssignmentEntry(Sales.CreditNote.Id,  "SalesDocument_Personnel_ID", "SalesDocument_Personnel_ID"),
            new ItemAssignmentEntry(Sales.CreditNote.Id,  "SalesDocument_Controlling_Personnel_ID", "salesby"),  // hardwired schema fieldname salesby

            new ItemAssignmentEntry(Sales.DeliveryNote.Id,  "SalesDocument_Personnel_ID", "SalesDocument_Personnel_ID"),
            new ItemAssignmentEntry(Sales.DeliveryNote.Id,  "SalesDocument_Controlling_Personnel_ID", "salesby"),  // hardwired schema fieldname salesby
            
            new ItemAssignmentEntry(Sales.Invoice.Id, "SalesDocument_Personnel_ID", "SalesDocument_Personnel_ID"),
            new ItemAssignmentEntry(Sales.Invoice.Id, "SalesDocument_Controlling_Personnel_ID", "salesby"),  // hardwired schema fieldname salesby
            
            new ItemAssignmentEntry(Sales.Order.Id,  "SalesDocument_Personnel_ID", "SalesDocument_Personnel_ID"),
            new ItemAssignmentEntry(Sales.Order.Id, "SalesDocument_Controlling_Personnel_ID", "salesby"),  // hardwired schema fieldname salesby
           
            new ItemAssignmentEntry(Sales.Quote.Id,  "SalesDocument_Personnel_ID", "SalesDocument_Personnel_ID"),
            new ItemAssignmentEntry(Sales.Quote.Id, "SalesDocument_Controlling_Personnel_ID", "salesby"),  // hardwired schema fieldname salesby
            
            new ItemAssignmentEntry(Sales.VersionedContract.Id,  "SalesDocument_Personnel_ID", "SalesDocument_Personnel_ID"),
            new ItemAssignmentEntry(Sales.VersionedContract.Id,  "SalesDocument_Controlling_Personnel_ID", "salesby"),  // hardwired schema fieldname salesby
        };

        /// <summary>
        /// Must stay declared after entries: static field initializers run in textual order, so
        /// placing this first would read a null list and fail the type initializer. Repeated IDs,
        /// such as the four account entries, collapse to one member.
        /// </summary>
        private static readonly HashSet<long> supportedBoids = entries.Select(x => x.Boid).Distinct().ToHashSet();

        /// <summary>
        /// Returns true for an object with at least one entry, whatever its properties. This is a
        /// hash lookup, so its cost does not grow with the table.
        /// </summary>
        public bool BusinessObjectAllowsAssignmentEvents(long boid)
        {
            return supportedBoids.Contains(boid);
        }

        /// <summary>
        /// Returns the static list itself, not a copy. A change made through a cast would be seen
        /// by every caller and would not update the set used by
        /// BusinessObjectAllowsAssignmentEvents.
        /// </summary>
        public IEnumerable<ItemAssignmentEntry> GetEntries()
        {
            return entries;
        }
    }
}
