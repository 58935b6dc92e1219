/*
 * Holds the IDs and date range of one contract version, together with the contract's next unbilled
 * period start. Start and end are stored as whole days, and an end of null or DateTime.MinValue
 * means open-ended.
 */
using System;

namespace Nortavex.Business.Sales.Contracts
{
	public class ContractVersionInfo
	{
	    private DateTime startDate;

	    private DateTime? endDate;

        public long ContractId { get; set; }

        /// <summary>
        /// The start date of the contract's next unbilled invoicing period.
        /// </summary>
        public DateTime ContractNextPeriodStartDate { get; set; }

	    public long VersionId { get; set; }

	    public DateTime StartDate
	    {
	        get { return this.startDate; }
	        // Drops the time of day, so 15:30 on a given day is stored as midnight of that day.
	        set { this.startDate = value.Date; }
	    }

	    public DateTime? EndDate
	    {
	        get { return this.endDate; }
	        set
	        {
	            if (value == default(DateTime?) || value == DateTime.MinValue)
	            {
	                this.endDate = null;
	            }
	            else
	            {
	                this.endDate = value.Value.Date;
	            }
	        }
	    }

        public UnboundedDateTimeInterval Interval
        {
            get { return new UnboundedDateTimeInterval(this.StartDate, this.EndDate); }
        }

        public bool IsNew
        {
            get { return this.VersionId == 0; }
        }

	    public ContractVersionInfo Clone()
        {
            // A shallow copy is enough because every field is a value type or a nullable value
            // type.
            return (ContractVersionInfo)this.MemberwiseClone();
        }

        public override bool Equals(object obj)
        {
            var that = obj as ContractVersionInfo;
            if (that == null)
            {
                return false;
            }

            return this.StartDate == that.StartDate
                    && Equals(this.endDate, that.endDate)
                    && this.ContractNextPeriodStartDate == that.ContractNextPeriodStartDate
                    && this.VersionId == that.VersionId
                    && this.ContractId == that.ContractId;
        }

        public override int GetHashCode()
        {
            // Hashes VersionId only; objects that are Equal always share a VersionId, so they get
            // the same hash.
            return this.VersionId.GetHashCode();
        }
    }
}
