/*
 * An immutable record of one employee's allocation factor over a period, with an optional
 * localizable message.
 */
using System;

namespace Nortavex.Business.ResourceDisposition
{
    public class Overallocation
    {
        public readonly long EmployeeId;
        public readonly DateTime Start;
        public readonly DateTime End;
        public readonly double Factor;
        public readonly LocalizableMessage Message;
        /// <summary>
        /// Leaves Message null.
        /// </summary>
        public Overallocation(long employeeId, DateTime start, DateTime end, double factor) : this(employeeId, start, end, factor, null) { }
        public Overallocation(long employeeId, DateTime start, DateTime end, double factor, LocalizableMessage message)
        {
            EmployeeId = employeeId;
            Start = start;
            End = end;
            Factor = factor;
            Message = message;
        }
    }
}
