/*
 * A provider maps phone call events to policies, and each policy names its related events and
 * executes within a caller's DBScript.
 */
using OblaTec.BW2Browser.Database;
using System.Collections.Generic;

namespace Nortavex.Business.CRM.Activity.Phone
{
    public interface IPhoneCallTaskPolicy
    {
        IEnumerable<PhoneCallEvent> GetAllRelatedEvents();
        void Execute(DBScript dbs);
    }

    public interface IPhoneCallTaskPolicyProvider
    {
        IEnumerable<IPhoneCallTaskPolicy> GetPolicies(IEnumerable<PhoneCallEvent> events);
    }
}
