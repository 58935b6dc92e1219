/*
 * Pairs a contract version as edited with the same version as loaded, and from the pair works out
 * whether it changed and which date ranges the change touches. IsNew and HasChanged decide whether
 * the update matters at all. AffectedIntervals takes the symmetric difference of the two intervals
 * and trims each piece with ContainedInOriginalAndModified, so that days both versions cover are
 * left out.
 */
using System.Collections.Generic;
using System.Linq;

namespace Nortavex.Business.Sales.Contracts
{
    public class ContractVersionInfoUpdate
    {
        public ContractVersionInfo Modified { get; }
        public ContractVersionInfo Original { get; }

        public ContractVersionInfoUpdate(ContractVersionInfo modified, ContractVersionInfo original)
        {
            Modified = modified;
            Original = original;

            // Rejects a pair where the modified version reports itself as new but an original was
            // still given; a null original is what makes IsNew true.
            if (modified.IsNew && original != null)
                throw new System.ArgumentException("A new version cannot have an original version");
        }

        public bool HasChanged
        {
            get
            {
                if (IsNew)
                    return true;
                
                // What counts as a change is whatever ContractVersionInfo.Equals compares.
                return !Original.Equals(Modified);
            }
        }

        public bool IsNew
        {
            get { return Original == null; }
        }

        public IEnumerable<UnboundedDateTimeInterval> AffectedIntervals
        {
            get
            {
                // A version with no original affects its whole new interval.
                if (Original == null)
                    return new [] { Modified.Interval };
                
                var difference = Modified.Interval.GetSymmetricDifference(Original.Interval);
                return ExcludeCommonEndPoints(difference).ToList();
            }
        }

        private IEnumerable<UnboundedDateTimeInterval> ExcludeCommonEndPoints(IEnumerable<UnboundedDateTimeInterval> difference)
        {
            foreach (var interval in difference)
            {
                // Start is read through Value, so each interval of the difference must have a
                // start; only the end may be open.
                var intervalStart = interval.Start.Value;
                var intervalEnd = interval.End;
                
                // A boundary day that lies inside both intervals is covered before and after the
                // edit, so it is moved one day inward. For example, a difference interval starting
                // on a day both intervals contain now starts the next day.
                if (ContainedInOriginalAndModified(intervalStart))
                    intervalStart = intervalStart.AddDays(1);
                
                if (ContainedInOriginalAndModified(intervalEnd))
                    intervalEnd = intervalEnd.Value.AddDays(-1);

                yield return new UnboundedDateTimeInterval(intervalStart, intervalEnd);
            }
        }

        // We need to not take the specified date into account label in one period and included in the next
        // e.g. update a version to have end date 2017-07-07
        private bool ContainedInOriginalAndModified(System.DateTime? date)
        {
            // An open end (null) never counts as shared; any other date must lie in both
            // intervals, with both end points included.
            if (date == null)
                return false;
            
            return Modified.Interval.Contains(date.Value, IncludeEndPoints.Both) &&
                   Original.Interval.Contains(date.Value, IncludeEndPoints.Both);
        }
    }
}
