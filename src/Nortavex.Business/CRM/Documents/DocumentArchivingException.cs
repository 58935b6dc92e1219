/*
 * Exception type thrown by DocumentArchivingService when archiving fails a file check.
 */
using System;

namespace Nortavex.Business.CRM.Documents
{
    public class DocumentArchivingException : ApplicationException
    {
        public DocumentArchivingException(string s) : base(s)
        {
        }
    }
}
