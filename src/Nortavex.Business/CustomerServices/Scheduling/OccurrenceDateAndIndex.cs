using System;

namespace Nortavex.Business.CustomerServices.Scheduling
{
    /// <summary>
    /// Calculated occurrence date and index
    /// </summary>
    public class OccurrenceDateAndIndex
    {
        /// <summary>
        /// Occurrence date
        /// </summary>
        public readonly DateTime Date;
        /// <summary>
        /// Occurrence index
        /// </summary>
        public readonly int Index;

        /// <summary>
        /// Create a new instance of <see cref="OccurrenceDateAndIndex"/> class
        /// </summary>
        /// <param name="date">Occurrence date</param>
        /// <param name="index">Occurrence index</param>
        public OccurrenceDateAndIndex(DateTime date, int index)
        {
            // The index is the occurrence's position as calculated by the recurrence, and it is
            // what matches generated orders with calculated ones.
            this.Date = date;
            this.Index = index;
        }
    }
}
