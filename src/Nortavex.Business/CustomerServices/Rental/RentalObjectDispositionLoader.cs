/*
 * Builds the data for a rental-object disposition schedule. Rental objects become the resources,
 * and rental notes, rental pauses, service orders (support-request cases) and rental-object
 * statuses become the dated bars placed on them. LoadModelAsync sends five SQL texts in one keyed
 * batch and turns each result set into usages through the four Create…ResourceUsage methods.
 * LoadModelItemAsync re-reads a single item with the same base queries plus an ID condition, so
 * one changed item can be refreshed without a full reload. Every usage resolves its rental object
 * through GetResource and gets its Duration from ResetDuration.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.ResourceDisposition;
using Nortavex.Controls.ResourceDisposition.RentalObject;
using Nortavex.Diagnostics.Extensions;
using Nortavex.ObjectModel;
using System.Diagnostics;
using System.Drawing;

namespace Nortavex.Business.CustomerServices.Rental
{
    public class RentalObjectDispositionLoader : IRentalObjectDispositionLoader
    {
        /// <summary>
        /// Used only by ResetDuration, to report a usage whose end lies before its start.
        /// </summary>
        private static readonly TraceSource ts = new TraceSource("Business.CustomerService");

        /// <summary>
        /// Rental-object statuses that get a status bar. The ids are joined with ", " into the SQL
        /// IN list of both the full and the single-item status query, so adding an id here shows
        /// that status in both paths; GetResource's colour choice in
        /// CreateRentalObjectStatusResourceUsage leaves any status without its own branch magenta.
        /// </summary>
        private static readonly long[] rentalObjectStatusesToShow = new long[]
        {
            Constants.CustomerServices.Dimensions.RentalObjectStatusInPreparation.Id,
            Constants.CustomerServices.Dimensions.RentalObjectStatusAfterPurchaseOrBeforeSaleModification.Id,
            Constants.CustomerServices.Dimensions.RentalObjectStatusFreeCustomer.Id,
            Constants.CustomerServices.Dimensions.RentalObjectStatusInRepair.Id,
        };

        /// <summary>
        /// Object types whose changes IsItemUpdateApplicable accepts. RentalPause is not in the
        /// set, although LoadModelItemAsync has a branch for it.
        /// </summary>
        private static readonly HashSet<long> applicableItemBoids = new HashSet<long>
        {
            Constants.CustomerServices.Objects.RentalNote.Id,
            Constants.CustomerServices.Objects.SupportRequest.Id,
            Constants.CustomerServices.Objects.RentalObject.Id,
        };

        /// <summary>
        /// Supplies SQL execution, filter text expansion, the item text cache and field captions to
        /// every method here.
        /// </summary>
        private readonly Portal portal;

        public RentalObjectDispositionLoader(Portal portal)
        {
            this.portal = portal;
        }

        /// <summary>
        /// Matches by object type only; the item id is not checked against what was loaded.
        /// </summary>
        public bool IsItemUpdateApplicable(ItemUniqueId itemUniqueId)
        {
            return applicableItemBoids.Contains(itemUniqueId.Boid);
        }

        /// <summary>
        /// Only the rental-object query uses filterSql. The four usage queries are limited by the
        /// registry start date or by status, so they can return usages for objects outside the
        /// filtered resource set.
        /// </summary>
        public async Task<ResourceDispositionModel<ResourceInfo, RentalObjectUsageInfo>> LoadModelAsync(string filterSql)
        {
            var filterRentalsQueryPart = "SELECT RentalObject_ID \r\nFROM terpRentalObjects\r\nLEFT JOIN terpProducts ON RentalObject_Product_ID = Product_ID\r\nLEFT JOIN terpProductsVariants ON RentalObject_ProductVariant_ID = ProductVariant_ID";
            // The caller's filter is passed through portal.ReplaceSQL and appended as the WHERE
            // clause, so it must be a valid condition over rental objects, products and product
            // variants.
            filterRentalsQueryPart += " WHERE " + portal.ReplaceSQL(filterSql, false, null);

            // Rental notes are kept only when their out date is on or after the
            // RentalDispositionStartDate registry value, rendered as a SQL timestamp literal;
            // pauses and service orders use the same cut-off on their own date column.
            var filterRentalNotesQueryPart = $@"{rentalNoteFormat} 
WHERE 
    RentalDocument_DateOut >= {BusinessProperty.GetTimeStamp(Constants.CustomerServices.Registry.RentalDispositionStartDate.Value, Microsoft.VisualBasic.DateFormat.GeneralDate)}";

            var filterRentalPausesQueryPart = $@"{rentalPauseFormat} 
WHERE 
    RentalDocument_DateOut >= {BusinessProperty.GetTimeStamp(Constants.CustomerServices.Registry.RentalDispositionStartDate.Value, Microsoft.VisualBasic.DateFormat.GeneralDate)}";

            // Besides the start date, a case must have the support-request object type and must
            // not be in the recycle bin.
            var filterServiceOrdersOrderByQueryPart =
$@"{serviceOrderFormat} 
WHERE 
    Case_BOID = {Constants.CustomerServices.Objects.SupportRequest.Id} AND
    Case_RecycleBin = 0 AND
    Case_ScheduledStartDate >= {BusinessProperty.GetTimeStamp(Constants.CustomerServices.Registry.RentalDispositionStartDate.Value, Microsoft.VisualBasic.DateFormat.GeneralDate)}";

            // The status query is not date-limited; it takes every active rental object whose
            // status is in rentalObjectStatusesToShow.
            var filterRentalObjectsOrderByQueryPart = $@"{rentalObjectStatusFormat} 
WHERE 
    RentalObject_Active = 1 AND
    RentalObject_Status_Dimension_ID IN ({string.Join(", ", rentalObjectStatusesToShow)})";

            // The keys name the result sets in the batch and are read back by the same strings
            // below, so a key must be renamed in both places.
            var queryParts = new Dictionary<string, string>
            {
                { "rentalObjectSql", filterRentalsQueryPart },
                { "rentalNoteSql", filterRentalNotesQueryPart },
                { "rentalPauseSql", filterRentalPausesQueryPart },
                { "serviceOrderSql", filterServiceOrdersOrderByQueryPart },
                { "rentalObjectStatusSql", filterRentalObjectsOrderByQueryPart },
            };

            // All five queries go out in one call; sqlResult is looked up by the keys of
            // queryParts.
            var sqlResult = await portal.GetTableRowsAsync(queryParts);

            // Resources are keyed by rental-object id so the Create methods can reuse them;
            // ToDictionary throws if the query returns the same RentalObject_ID twice.
            var resources = sqlResult["rentalObjectSql"].Select(
                row =>
                {
                    var rentalObjectId = row.AsInt64("RentalObject_ID");
                    return new ResourceInfo
                    {
                        Id = rentalObjectId,
                        Code = portal.Cache.GetItemTextShort(rentalObjectId),
                        Name = portal.Cache.GetItemTextMedium(rentalObjectId),
                    };
                }).ToDictionary(i => i.Id);

            // Usages are collected in a fixed order: notes, then pauses, then service orders, then
            // statuses. No usage is dropped when its rental object is missing from resources.
            var usages = new List<RentalObjectUsageInfo>();
            foreach (var row in sqlResult["rentalNoteSql"])
            {
                var usage = CreateRentalNoteResourceUsage(row, resources);
                usages.Add(usage);
            }

            foreach (var row in sqlResult["rentalPauseSql"])
            {
                var usage = CreateRentalPauseResourceUsage(row, resources);
                usages.Add(usage);
            }

            foreach (var row in sqlResult["serviceOrderSql"])
            {
                var usage = CreateServiceOrderResourceUsage(row, resources);
                usages.Add(usage);
            }

            foreach (var row in sqlResult["rentalObjectStatusSql"])
            {
                var usage = CreateRentalObjectStatusResourceUsage(row, resources);
                usages.Add(usage);
            }

            // Resources lists only the filtered rental objects; a ResourceInfo that GetResource
            // builds for another object appears only on its usage.
            return new ResourceDispositionModel<ResourceInfo, RentalObjectUsageInfo>
            {
                Resources = resources.Values.ToList(),
                Appointments = usages,
            };
        }

        /// <summary>
        /// Reloads one usage by id and object type, with the same column lists and conditions as
        /// LoadModelAsync. It returns null when the row no longer qualifies, for example a note
        /// before the start date, a recycled case, or an inactive object or one with another
        /// status.
        /// </summary>
        public async Task<RentalObjectUsageInfo> LoadModelItemAsync(long itemId, long itemBoid,
            IDictionary<long, ResourceInfo> resources)
        {
            string filterQuery;
            // For notes the id is matched against RentalDocument_ID, which equals SalesDocument_ID
            // through the join, so it is the same value CreateRentalNoteResourceUsage stores as
            // Id.
            if (itemBoid == Constants.CustomerServices.Objects.RentalNote.Id)
            {
                filterQuery = $@"{rentalNoteFormat} 
WHERE 
    RentalDocument_ID = {itemId} AND
    RentalDocument_DateOut >= {BusinessProperty.GetTimeStamp(Constants.CustomerServices.Registry.RentalDispositionStartDate.Value, Microsoft.VisualBasic.DateFormat.GeneralDate)}";
            }

            else if (itemBoid == Constants.CustomerServices.Objects.RentalPause.Id)
            {
                filterQuery = $@"{rentalPauseFormat} 
WHERE 
    RentalPause_ID = {itemId} AND
    RentalDocument_DateOut >= {BusinessProperty.GetTimeStamp(Constants.CustomerServices.Registry.RentalDispositionStartDate.Value, Microsoft.VisualBasic.DateFormat.GeneralDate)}";
            }
            else if (itemBoid == Constants.CustomerServices.Objects.SupportRequest.Id)
            {
                filterQuery = $@"{serviceOrderFormat} 
WHERE 
    Case_ID = {itemId} AND
    Case_RecycleBin = 0 AND
    Case_ScheduledStartDate >= {BusinessProperty.GetTimeStamp(Constants.CustomerServices.Registry.RentalDispositionStartDate.Value, Microsoft.VisualBasic.DateFormat.GeneralDate)}";
            }
            else
            {
                // Any object type other than the three above, RentalObject included, is treated as
                // a rental-object id for the status query, matching the status usage whose Id is
                // the rental-object id.
                filterQuery = $@"{rentalObjectStatusFormat} 
WHERE 
    RentalObject_ID = {itemId} AND
    RentalObject_Active = 1 AND
    RentalObject_Status_Dimension_ID IN ({string.Join(", ", rentalObjectStatusesToShow)})";
            }

            // The type test is repeated after the query so the matching Create method maps the
            // row; only the first row is used.
            Table table = await portal.GetTableAsync(filterQuery);

            if (itemBoid == Constants.CustomerServices.Objects.RentalNote.Id)
            {
                return table.GetTableRows().Select(row => CreateRentalNoteResourceUsage(row, resources))
                    .FirstOrDefault();
            }

            if (itemBoid == Constants.CustomerServices.Objects.RentalPause.Id)
            {
                return table.GetTableRows().Select(row => CreateRentalPauseResourceUsage(row, resources))
                    .FirstOrDefault();
            }

            if (itemBoid == Constants.CustomerServices.Objects.SupportRequest.Id)
            {
                return table.GetTableRows().Select(row => CreateServiceOrderResourceUsage(row, resources))
                    .FirstOrDefault();
            }

            // Only the status row is mapped here, even when itemBoid is an unrelated type.
            return table.GetTableRows()
                .Select(row => CreateRentalObjectStatusResourceUsage(row, resources)).FirstOrDefault();
        }

        /// <summary>
        /// Maps one rental-note row to a red bar that may be moved and resized but not deleted.
        /// StatusId holds the sales edit status, and RentStatusId holds the rental status.
        /// </summary>
        private RentalObjectUsageInfo CreateRentalNoteResourceUsage(ITableRow row,
            IDictionary<long, ResourceInfo> resources)
        {
            var resourceId = row.AsInt64("RentalDocument_RentalObject_ID");
            var resource = GetResource(portal, resources, resourceId);
            var dateStart = row.AsDateTime("RentalDocument_DateOut");
            var dateEnd = row.AsDateTime("RentalDocument_DateIn");
            var dateCreated = row.AsDateTime("SalesDocument_Date");
            var accountId = row.AsInt64("SalesDocument_Account_ID");
            var statusId = row.AsInt64("RentalDocument_RentalStatus_Dimension_ID");
            var documentEditStatusId = row.AsInt64("SalesDocument_Edit_Status_Dimension_ID");
            var contactId = row.AsInt64("SalesDocument_AccountContact_ID");
            var projectId = row.AsInt64("SalesDocument_Project_ID");

            // An id of 0 leaves the matching *Info text null instead of asking the cache. IsClosed
            // is true only for the closed edit status.
            var usage = new RentalNoteUsageInfo
            {
                Code = row.AsInt32("SalesDocument_Number").ToString(),
                Created = dateCreated,
                Name = row.AsString("SalesDocument_Subject"),
                Start = dateStart,
                End = dateEnd,
                AccountId = accountId,
                RentalObjectId = resourceId,
                ContactId = contactId,
                ProjectId = projectId,
                Id = row.AsInt64("SalesDocument_ID"),
                Resource = resource,

                StatusId = documentEditStatusId,
                RentStatusId = statusId,
                IsClosed = documentEditStatusId == Constants.Sales.Dimensions.EditStatusClosed.Id,
                AccountInfo = accountId == 0 ? null : portal.Cache.GetItemTextMedium(accountId),
                ContactInfo = contactId == 0 ? null : portal.Cache.GetItemTextMedium(contactId),
                ProjectInfo = projectId == 0 ? null : portal.Cache.GetItemTextMedium(projectId),
                RentalObjectInfo = resourceId == 0 ? null : portal.Cache.GetItemTextMedium(resourceId),

                Color = Color.Red,
                ResizeAllowed = true,
                DragAndDropAllowed = true,
                DeleteAllowed = false
            };

            // Must run after Start and End are set, because Duration is derived from them.
            ResetDuration(usage);

            return usage;
        }

        /// <summary>
        /// Maps one rental-pause row to a light-blue, fixed bar. It has no account, contact or
        /// project, and Created is taken from the pause start.
        /// </summary>
        private RentalObjectUsageInfo CreateRentalPauseResourceUsage(ITableRow row,
            IDictionary<long, ResourceInfo> resources)
        {
            var resourceId = row.AsInt64("RentalDocument_RentalObject_ID");
            var resource = GetResource(portal, resources, resourceId);
            var dateStart = row.AsDateTime("RentalPause_DateStart");
            var dateEnd = row.AsDateTime("RentalPause_DateEnd");

            // The code joins the rental note number with the translated caption of the RentalPause
            // field, e.g. number 1042 gives "1042 - <caption>", so the pause is tied to its note
            // on the schedule.
            var usage = new RentalPauseUsageInfo
            {
                Code = $"{row.AsInt32("SalesDocument_Number")} - {portal.Translation.GetFieldCurrentCaption("RentalPause", null)}",
                Created = dateStart,
                Start = dateStart,
                End = dateEnd,
                RentalObjectId = resourceId,
                Id = row.AsInt64("RentalPause_ID"),
                Resource = resource,
                RentalNoteNumber = row.AsInt32("SalesDocument_Number"),

                IsClosed = false,
                RentalObjectInfo = resourceId == 0 ? null : portal.Cache.GetItemTextMedium(resourceId),

                Color = Color.LightBlue,
                ResizeAllowed = false,
                DragAndDropAllowed = false,
                DeleteAllowed = false
            };

            ResetDuration(usage);

            return usage;
        }

        /// <summary>
        /// Maps one support-request case to a dark-grey, fixed bar on the rental object that shares
        /// the case's maintenance object.
        /// </summary>
        private RentalObjectUsageInfo CreateServiceOrderResourceUsage(ITableRow row,
            IDictionary<long, ResourceInfo> resources)
        {
            // The rental-object id comes from the join on maintenance object, so a case whose
            // maintenance object has several rental objects yields one row, and one usage, per
            // rental object.
            var resourceId = row.AsInt64("RentalObject_ID");
            var resource = GetResource(portal, resources, resourceId);
            var dateStart = row.AsDateTime("Case_ScheduledStartDate");
            var dateEnd = row.AsDateTime("Case_ScheduledCloseDate");
            var dateCreated = row.AsDateTime("Case_ReportedDate");
            var accountId = row.AsInt64("Case_Account_ID");
            var statusId = row.AsInt64("Case_Status_Dimension_ID");
            var contactId = row.AsInt64("Case_AccountContact_ID");
            var projectId = row.AsInt64("Case_Project_ID");

            // Case_Number is read through the row indexer and ToString, not a typed accessor.
            // IsClosed is true only for the closed support-request status.
            var usage = new ServiceOrderUsageInfo
            {
                Code = row["Case_Number"].ToString(),
                Created = dateCreated,
                Name = row.AsString("Case_Subject"),
                Start = dateStart,
                End = dateEnd,
                AccountId = accountId,
                RentalObjectId = resourceId,
                ContactId = contactId,
                ProjectId = projectId,
                Id = row.AsInt64("Case_ID"),
                Resource = resource,

                StatusId = statusId,
                IsClosed = statusId == Constants.CustomerServices.Dimensions.SupportRequestStatusClosed.Id,
                AccountInfo = accountId == 0 ? null : portal.Cache.GetItemTextMedium(accountId),
                ContactInfo = contactId == 0 ? null : portal.Cache.GetItemTextMedium(contactId),
                ProjectInfo = projectId == 0 ? null : portal.Cache.GetItemTextMedium(projectId),
                RentalObjectInfo = resourceId == 0 ? null : portal.Cache.GetItemTextMedium(resourceId),

                Color = Color.DarkGray,
                ResizeAllowed = false,
                DragAndDropAllowed = false,
                DeleteAllowed = false
            };

            ResetDuration(usage);

            return usage;
        }

        /// <summary>
        /// Maps one active rental object to a status bar. The bar runs from the item's last
        /// mutation date until the earliest future rental note, or stays open.
        /// </summary>
        private RentalObjectUsageInfo CreateRentalObjectStatusResourceUsage(ITableRow row,
            IDictionary<long, ResourceInfo> resources)
        {
            long resourceId = row.AsInt64("RentalObject_ID");
            var resource = GetResource(portal, resources, resourceId);
            var dateStart = row.AsDateTime("Item_MutationDate");
            // From the tRentalNotes common table expression: the earliest out date after GETDATE()
            // among non-deleted rental notes of this object, joined with LEFT JOIN.
            var dateEnd = row.AsDateTime("RentalDocument_DateOut");
            var statusId = row.AsInt64("RentalObject_Status_Dimension_ID");

            // DateTime.MinValue is treated as no next rental. The after-purchase/before-sale
            // status is always open-ended, whatever rentals follow. DateTime.MaxValue still gives
            // a positive Duration in ResetDuration.
            if (dateEnd == DateTime.MinValue || statusId == Constants.CustomerServices.Dimensions.RentalObjectStatusAfterPurchaseOrBeforeSaleModification.Id)
            {
                dateEnd = DateTime.MaxValue;
            }

            // Magenta is the fallback colour; of the listed statuses only in-repair has no own
            // branch and keeps it.
            var color = Color.Magenta;
            if (statusId == Constants.CustomerServices.Dimensions.RentalObjectStatusAfterPurchaseOrBeforeSaleModification.Id)
            {
                color = Color.Blue;
            }
            if (statusId == Constants.CustomerServices.Dimensions.RentalObjectStatusInPreparation.Id)
            {
                color = Color.Orange;
            }
            if (statusId == Constants.CustomerServices.Dimensions.RentalObjectStatusFreeCustomer.Id)
            {
                color = Color.Green;
            }

            // Id is the rental-object id, which is the value LoadModelItemAsync's last branch
            // filters on. Created is the load time, not a stored date.
            var usage = new StatusUsageInfo
            {
                Code = row.AsString("RentalObject_Name"),
                Created = DateTime.Now,
                Name = row.AsString("RentalObject_Name"),
                Start = dateStart,
                End = dateEnd,
                RentalObjectId = resourceId,
                Id = resourceId,
                Resource = resource,

                StatusId = statusId,
                IsClosed = false,
                RentalObjectInfo = resourceId == 0 ? null : portal.Cache.GetItemTextMedium(resourceId),

                Color = color,
                ResizeAllowed = false,
                DragAndDropAllowed = false,
                DeleteAllowed = false
            };

            ResetDuration(usage);

            return usage;
        }

        /// <summary>
        /// Shared column list and joins for rental notes; rows whose sales document has the deleted
        /// edit status are excluded, and callers append their own WHERE clause.
        /// </summary>
        private static readonly string rentalNoteFormat = string.Format($@"
SELECT RentalDocument_RentalObject_ID, RentalDocument_DateIn,
RentalDocument_DateOut, SalesDocument_Account_ID,
RentalDocument_RentalStatus_Dimension_ID, SalesDocument_Edit_Status_Dimension_ID, SalesDocument_AccountContact_ID,
SalesDocument_Project_ID, SalesDocument_ID, SalesDocument_Number, SalesDocument_Subject, SalesDocument_Date
FROM terpRentalDocuments
JOIN terpSalesDocuments On SalesDocument_ID = RentalDocument_ID AND SalesDocument_Edit_Status_Dimension_ID <> {
                Constants.Sales.Dimensions.EditStatusDeleted.Id}
JOIN terpRentalObjects ON RentalObject_ID = RentalDocument_RentalObject_ID
JOIN terpMaintenanceObjects ON MaintenanceObject_ID = RentalObject_MaintenanceObject_ID");

        /// <summary>
        /// Pause rows reach the rental object through their rental document; the same
        /// deleted-edit-status exclusion applies.
        /// </summary>
        private static readonly string rentalPauseFormat = string.Format($@"
SELECT RentalPause_ID, RentalDocument_RentalObject_ID, RentalPause_DateStart, RentalPause_DateEnd, SalesDocument_Number, SalesDocument_Subject
FROM terpRentalPauses
JOIN terpRentalDocuments ON RentalDocument_ID = RentalPause_RentalDocument_ID
JOIN terpSalesDocuments ON SalesDocument_ID = RentalDocument_ID AND SalesDocument_Edit_Status_Dimension_ID <> {
                Constants.Sales.Dimensions.EditStatusDeleted.Id}
JOIN terpRentalObjects ON RentalObject_ID = RentalDocument_RentalObject_ID
JOIN terpMaintenanceObjects ON MaintenanceObject_ID = RentalObject_MaintenanceObject_ID");

        /// <summary>
        /// Cases are joined to rental objects through the maintenance object; the support-request
        /// type and the recycle-bin condition are added by the callers.
        /// </summary>
        private static readonly string serviceOrderFormat =
            "SELECT RentalObject_ID, Case_Account_ID, Case_AccountContact_ID, \r\nCase_ScheduledStartDate, Case_ScheduledCloseDate, Case_MaintenanceObject_ID,\r\nCase_Status_Dimension_ID, Case_Project_ID, Case_ID, Case_Number, Case_Subject, Case_ReportedDate \r\n" +
            "FROM terpCases\r\n" +
            "JOIN terpRentalObjects ON RentalObject_MaintenanceObject_ID = Case_MaintenanceObject_ID";

        /// <summary>
        /// tRentalNotes reduces each rental object to its earliest future, non-deleted note's out
        /// date. The LEFT JOIN keeps objects without one, and tbw2Items supplies the mutation date
        /// used as the bar start.
        /// </summary>
        private static readonly string rentalObjectStatusFormat = string.Format($@"WITH tRentalNotes AS (
SELECT RentalDocument_RentalObject_ID, MIN(RentalDocument_DateOut) AS RentalDocument_DateOut
FROM terpRentalDocuments
JOIN terpSalesDocuments ON SalesDocument_ID = RentalDocument_ID AND SalesDocument_Edit_Status_Dimension_ID <> {
                Constants.Sales.Dimensions.EditStatusDeleted.Id}
WHERE RentalDocument_DateOut>GETDATE()
GROUP BY RentalDocument_RentalObject_ID
)
SELECT RentalObject_ID, RentalObject_Name, RentalObject_Status_Dimension_ID, Item_MutationDate, RentalDocument_DateOut
FROM terpRentalObjects
JOIN tbw2Items On Item_ID = RentalObject_ID
LEFT JOIN tRentalNotes ON RentalDocument_RentalObject_ID = RentalObject_ID
");

        /// <summary>
        /// Returns null for id 0. Otherwise it returns the loaded entry, or a new ResourceInfo
        /// filled from the portal cache when resources is null or lacks the id.
        /// </summary>
        public static ResourceInfo GetResource(Portal portal, IDictionary<long, ResourceInfo> resources,
            long resourceId)
        {
            ResourceInfo resource = null;
            if (resourceId != 0)
            {
                // A newly built resource is not added to resources, so each miss on the same id
                // builds another instance.
                if (resources == null || !resources.TryGetValue(resourceId, out resource))
                {
                    resource = new ResourceInfo
                    {
                        Id = resourceId,
                        Code = portal.Cache.GetItemTextShort(resourceId),
                        Name = portal.Cache.GetItemTextMedium(resourceId),
                    };
                }
            }

            return resource;
        }

        /// <summary>
        /// Duration is End minus Start. A missing Start gives zero, and a negative result is
        /// clamped to zero and logged as an error.
        /// </summary>
        public static void ResetDuration(RentalObjectUsageInfo rentalObject)
        {
            rentalObject.Duration = TimeSpan.Zero;

            // Duration is already zero here, so a usage without a start keeps a zero length.
            if (!rentalObject.Start.HasValue)
            {
                return;
            }

            // Example: Start 10:00 and End 08:00 on the same day give minus two hours, which the
            // check below replaces with zero.
            rentalObject.Duration = rentalObject.End - rentalObject.Start.Value;
            if (rentalObject.Duration.TotalSeconds < 0)
            {
                rentalObject.Duration = TimeSpan.Zero;
                ts.Error1("Rental dispoisition object [" + rentalObject.Name +
                         "] has negative duration. Replaced with 0.");
            }
        }
    }
}
