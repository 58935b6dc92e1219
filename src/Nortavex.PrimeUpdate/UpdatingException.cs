/*
 * Exception for update failures that carries a severity Level. The parameterless constructor uses
 * a null message and Critical level, and a failed portal login throws it as Critical.
 */
using System;
using System.Runtime.Serialization;

namespace Nortavex.PrimeUpdate
{
    [Serializable]
    public class UpdatingException : Exception
    {
        public UpdatingExceptionLevel Level { get; private set; }

        public UpdatingException() : this(null, UpdatingExceptionLevel.Critical)
        {
        }

        protected UpdatingException(SerializationInfo info, StreamingContext context) : base(info, context)
        {         
        }

        public UpdatingException(string message, UpdatingExceptionLevel level) : base(message)
        {
            Level = level;
        }
    }
}
