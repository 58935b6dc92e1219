/*
 * Declares storage for phone call events: add one, load all, and delete by ids within a
 * caller-supplied DBScript.
 */
using OblaTec.BW2Browser.Database;
using System.Collections.Generic;

namespace Nortavex.Business.CRM.Activity.Phone
{
    public interface IPhoneCallEventsRepository
    {
        void AddEvent(PhoneCallEvent phoneCallEvent);
        void DeleteEvents(DBScript dbs, IEnumerable<long> eventIds);
        IEnumerable<PhoneCallEvent> LoadEvents();
    }
}
