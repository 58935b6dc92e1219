/*
 * Combinable flags for occurrence job actions; for example, Create | Delete equals 5.
 */
using System;

namespace Nortavex.Business.CRM.Activity.Jobs
{
    [Flags]
    public enum OccurrenceJobMode
    {
        None = 0,
        Create = 1,
        Update = 2,
        Delete = 4
    }
}
