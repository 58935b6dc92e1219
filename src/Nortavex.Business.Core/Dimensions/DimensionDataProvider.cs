/*
 * Turns named status filters and active flags into sets of dimension item ids read from the
 * portal's in-memory cache. GetDimensionIds maps a fixed code to a list of dimension object ids
 * plus field checks, and GetActiveIdentifierIds and GetActiveDimensionIds build similar requests;
 * all three hand them to LoadDimensionIds. That method verifies that each dimension and field is
 * cached, keeps the ids whose cached field value equals the required value, and unions the results
 * across dimensions. The returned sequences are deferred LINQ queries, so the cached values are
 * read only when the caller enumerates them.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Dimensions
{
    public class DimensionDataProvider : IDimensionDataProvider
    {
        /// <summary>
        /// One required field value: the cached column name and the exact string that column must
        /// hold, such as "1" or "0".
        /// </summary>
        private class DimensionFieldCheck
        {
            public string FieldName, FieldValue;

            public DimensionFieldCheck(string fieldName, string fieldValue)
            {
                this.FieldName = fieldName;
                this.FieldValue = fieldValue;
            }
        }

        /// <summary>
        /// Switches on the exact, case-sensitive code, so a null or unknown code reaches default
        /// and throws ArgumentException. Each case lists the dimension objects to search and the
        /// checks to apply. For example, "activitystatusactive" returns the appointment, task and
        /// email status ids whose Dimension_CustomBit01 is "1", and "activitystatusinactive"
        /// searches the same dimensions for "0".
        /// </summary>
        public IEnumerable<long> GetDimensionIds(string dimensionCode)
        {
            IEnumerable<long> result;

            switch (dimensionCode)
            {
                case "activitystatusactive":
                    result =
                    LoadDimensionIds(new long[] {
                    Constants.Activities.Objects.AppointmentStatus.Id,
                    Constants.Activities.Objects.TaskStatus.Id,
                    Constants.Activities.Objects.EmailStatus.Id },
                             new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit01", "1"),
                    });
                    break;

                case "activitystatusinactive":
                    result =
                    LoadDimensionIds(new long[] {
                    Constants.Activities.Objects.AppointmentStatus.Id,
                    Constants.Activities.Objects.TaskStatus.Id,
                    Constants.Activities.Objects.EmailStatus.Id },
                                                   new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit01", "0"),
                    });
                    break;

                case "casestatusactive":
                    result =
                    LoadDimensionIds(new long[] {
                    Constants.CustomerServices.Objects.KnowledgeBaseArticleStatus.Id,
                    Constants.CustomerServices.Objects.ServiceRequestStatus.Id,
                    Constants.CustomerServices.Objects.ChangeStatus.Id },
                     new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit01", "1"),
                     });
                    break;

                case "casetaskstatusactive":
                    result =
                    LoadDimensionIds(new long[] { Constants.CustomerServices.Objects.ChangeTaskStatus.Id },
                     new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit01", "1"),
                     });
                    break;

                case "projecttaskstatusactive":
                    result = LoadDimensionIds(new long[] { Constants.Projects.Objects.WorkPackageStatus.Id }, new DimensionFieldCheck[] { new DimensionFieldCheck("Dimension_CustomBit01", "1") });
                    break;

                // The allow-services codes read Dimension_CustomBit02 rather than Bit01, on the
                // same status dimensions as the matching active code.
                case "projecttaskstatusallowservices":
                    result = LoadDimensionIds(new long[] { Constants.Projects.Objects.WorkPackageStatus.Id }, new DimensionFieldCheck[] { new DimensionFieldCheck("Dimension_CustomBit02", "1") });
                    break;

                case "projectstatusactive":
                    result =
                    LoadDimensionIds(new long[] {
                    Constants.Projects.Objects.ProjectStatus.Id,
                    Constants.Projects.Objects.CampaignStatus.Id,
                    Constants.Projects.Objects.OpportunityStatus.Id },
                     new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit01", "1"),
                     });
                    break;

                case "projectstatusallowservices":
                    result =
                    LoadDimensionIds(new long[] {
                    Constants.Projects.Objects.ProjectStatus.Id,
                    Constants.Projects.Objects.CampaignStatus.Id,
                    Constants.Projects.Objects.OpportunityStatus.Id },
                    new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit02", "1"),
                    });
                    break;

                // The four sales codes all search the document status dimension and differ only in
                // which custom bit, 01 to 04, must be "1". A single status can therefore match
                // several of these codes.
                case "salesstatussales":
                    result =
                    LoadDimensionIds(new long[] {
                    Constants.Sales.Objects.DocumentStatus.Id },
                     new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit01", "1"),
                     });
                    break;

                case "salesstatusdebtor":
                    result =
                    LoadDimensionIds(new long[] {
                    Constants.Sales.Objects.DocumentStatus.Id },
                    new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit02", "1"),
                    });
                    break;

                case "salesstatusreleased":
                    {
                        result =
                            LoadDimensionIds(new long[] {
                            Constants.Sales.Objects.DocumentStatus.Id },
                            new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit03", "1"),
                        });
                        break;
                    }

                case "salesstatusdebtoractive":
                    {
                        result =
                            LoadDimensionIds(new long[] {
                            Constants.Sales.Objects.DocumentStatus.Id },
                            new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit04", "1"),
                        });
                        break;
                    }

                // Uses the same flag as the activity codes, but leaves out the email status
                // dimension.
                case "recurrencestatusactive":
                    result =
                    LoadDimensionIds(new long[] {
                    Constants.Activities.Objects.AppointmentStatus.Id,
                    Constants.Activities.Objects.TaskStatus.Id },
                              new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit01", "1"),
                        });
                    break;

                case "recurrencestatusinactive":
                    result =
                    LoadDimensionIds(new long[] {
                    Constants.Activities.Objects.AppointmentStatus.Id,
                    Constants.Activities.Objects.TaskStatus.Id },
                              new DimensionFieldCheck[]{
                new DimensionFieldCheck("Dimension_CustomBit01", "0"),
                        });
                    break;

                case "opportunityresultactive":
                    result = LoadDimensionIds(
                        new long[] {
                            Constants.Projects.Objects.CampaignTargetStatus.Id
                        },
                        new DimensionFieldCheck[] {
                            new DimensionFieldCheck("Dimension_CustomBit01", "1"),
                        });
                    break;

                case "routeplanstatusactive":
                    result = LoadDimensionIds(
                        new long[] {
                            Constants.Sales.Objects.RoutePlanStatus.Id
                        }, 
                        new DimensionFieldCheck[] {
                            new DimensionFieldCheck("Dimension_CustomBit01", "1"),
                        });
                    break;

                default:
                    throw new ArgumentException(string.Format("Unsupported dimension code [{0}]", dimensionCode));
            }

            return result;
        }

        /// <summary>
        /// Unions two lookups: every tag with Dimension_Active "1", and personal tags that are
        /// active and whose Dimension_Custom1_Item_ID equals the user id as text (user 42 requires
        /// "42"). Union drops any id that occurs in both sets.
        /// </summary>
        public IEnumerable<long> GetActiveIdentifierIds(long userId)
        {
            return LoadDimensionIds(new long[] { Constants.Common.Objects.Tag.Id },
                    new DimensionFieldCheck[] { 
                        new DimensionFieldCheck("Dimension_Active", "1"),
                    }).Union(
                            LoadDimensionIds(new long[] { Constants.Common.Objects.PersonalTag.Id },
                        new DimensionFieldCheck[] { 
                        new DimensionFieldCheck("Dimension_Active", "1"),
                        new DimensionFieldCheck("Dimension_Custom1_Item_ID", userId.ToString()),
                        }));
        }

        /// <summary>
        /// Works with any cached dimension object and filters only on Dimension_Active "1". An
        /// uncached id throws ArgumentException when the method is called, not when the result is
        /// enumerated.
        /// </summary>
        public IEnumerable<long> GetActiveDimensionIds(long businessObjectId)
        {
            return LoadDimensionIds(new long[] { businessObjectId },
      new DimensionFieldCheck[] { 
                        new DimensionFieldCheck("Dimension_Active", "1"),
          });
        }

        /// <summary>
        /// Several checks on one dimension combine as AND through chained Where filters; several
        /// dimensions combine as OR through Union, which removes duplicate ids. The loop runs at
        /// call time, so a missing dimension or field fails immediately, while the value
        /// comparisons wait until the result is enumerated. An empty boids array yields an empty
        /// sequence, and an empty checks array yields every cached id of each dimension.
        /// </summary>
        private IEnumerable<long> LoadDimensionIds(long[] boids, DimensionFieldCheck[] checks)
        {
            IEnumerable<long> result = new List<long>();

            foreach (long boid in boids)
            {
                // Checking IsCached first turns a missing dimension into an ArgumentException that
                // names its id.
                if (!Portal.CurrentInstance.Cache.IsCached(boid))
                {
                    throw new ArgumentException(string.Format("Dimension [{0}] is not cached", boid));
                }

                IEnumerable<long> dimensionIds = null;
                try
                {
                    dimensionIds = Portal.CurrentInstance.Cache.GetCachedIDs(boid);
                }
                catch (Exception ex)
                {
                    // Any failure while reading the cache is rethrown as ArgumentException
                    // carrying the dimension's medium text and the caught message. The caught
                    // exception itself is not attached as the inner exception.
                    throw new ArgumentException(string.Format("Failed to load dimension [{0}] cache: [{1}]", Portal.CurrentInstance.Cache.GetItemTextMedium(boid), ex.Message));
                }

                foreach (DimensionFieldCheck check in checks)
                {
                    int fieldIndex = -1;
                    // A result of -1 means the field is not among the cached columns of this
                    // dimension. The index must be known before filtering, because the lambda
                    // below reads it.
                    fieldIndex = Portal.CurrentInstance.Cache.GetCacheFieldIndex(boid, check.FieldName);
                    if (fieldIndex == -1)
                    {
                        throw new ArgumentException(string.Format("Field [{0}], is not cached for dimension [{1}]",
                            check.FieldName, Portal.CurrentInstance.Cache.GetItemTextMedium(boid)));
                    }

                    // The lambda captures this iteration's own fieldIndex and check, so each
                    // stacked filter keeps its own field. Each id's cached row is fetched again
                    // every time the result is enumerated.
                    dimensionIds = dimensionIds.Where(x =>
                        Portal.CurrentInstance.Cache.GetCachedValues(x)[fieldIndex] == check.FieldValue
                    );
                }

                result = result.Union(dimensionIds);
            }

            return result;
        }
    }
}
