/*
 * An exception for resource disposition failures whose employee and period also show up as
 * parameters of its localizable message.
 */
using System;

namespace Nortavex.Business.ResourceDisposition
{
    public class ResourceDispositionException : LocalizableException
    {
        public long m_EmployeeId;
        private DateTime m_Start;
        private DateTime m_End;
        public long EmployeeId
        {
            get { return m_EmployeeId; }
            private set
            {
                m_EmployeeId = value;
                LocalizableMessage.SetId("employee", value);
            }
        }

        public DateTime Start
        {
            get { return m_Start; }
            private set
            {
                m_Start = value;
                LocalizableMessage.SetDateTime("start", value);
            }
        }

        public DateTime End
        {
            get { return m_End; }
            private set
            {
                m_End = value;
                LocalizableMessage.SetDateTime("end", value);
            }
        }

        public ResourceDispositionException(string key)
            : base(key)
        {
        }

        public ResourceDispositionException(string key, string format)
            : base(key, format)
        {
        }

        /// <summary>
        /// Sets the values through the private setters, so the message receives the "employee",
        /// "start" and "end" parameters. The two shorter constructors leave these properties at
        /// their defaults and the parameters unset.
        /// </summary>
        public ResourceDispositionException(string key, string format, long employeeId, DateTime start, DateTime end)
            : base(key, format)
        {
            EmployeeId = employeeId;
            Start = start;
            End = end;
        }
    }
}
