namespace Nortavex.Business.CustomerServices.Scheduling
{
    /// <summary>
    /// Schedulind policy definition
    /// </summary>
    public class ServiceSchedulingPolicy
    {
        /// <summary>
        /// Reference id for the service
        /// </summary>
        public long ServiceId { get; set; }
        
        /// <summary>
        /// Maintanance object Id
        /// </summary>
        public long ServiceTargetId { get; set; }

        /// <summary>
        /// Id of maintenance object's service - the service instance.
        /// </summary>
        public long ServiceAssignmentId { get; set; }

        /// <summary>
        /// Policy object
        /// </summary>
        public ISchedulingPolicy Policy { get; set; }
    }
}
