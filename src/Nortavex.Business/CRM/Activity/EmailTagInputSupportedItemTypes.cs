using System;

namespace Nortavex.Business.CRM.Activity
{
    /// <summary>
    /// Supported items in Email TagInput
    /// It is combination of bitflag
    /// </summary>
    [Flags]
    public enum EmailTagInputSupportedItemTypes
    {
        /// <summary>
        /// Values are powers of two, so 12 means Account and Contact.
        /// </summary>
        None = 0,
        Employee = 1,
        Team = 2,
        Account = 4,
        Contact = 8,
        PrivateContact = 16,
        AnyEmail = 32,
        EmailDistributionList = 64
    }
}
