using System;

namespace Nortavex.Connectivity.Mime
{
    /// <summary>
    /// Represents a conversin error.
    /// </summary>
    public class ConversionException : Exception
    {        
        /// <summary>
        /// Initializes a new instance of the <see cref="ConversionException"/> class.
        /// </summary>
        /// <param name="message">The message that describes the error.</param>
        public ConversionException(string message)
          : base(message)
        {            
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ConversionException"/> class.
        /// </summary>
        /// <param name="message">The message that describes the error.</param>
        /// <param name="innerException">The exception that is the cause of this exception.</param>
        public ConversionException(string message, Exception innerException)
          : base(message, innerException)
        {
        }
    }
}
