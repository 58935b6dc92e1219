/*
 * Shared base for task policies, holding one caller's group of phone call events. An empty group
 * is rejected in the constructor. GetAllRelatedEvents returns the whole group, and subclasses
 * supply only Execute.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.CRM.Activity.Phone.PhoneCallTaskPolicy
{
	public abstract class PhoneCallTaskPolicyBase : IPhoneCallTaskPolicy
	{
		protected IEnumerable<PhoneCallEvent> events;

		public abstract void Execute(DBScript dbs);

		public PhoneCallTaskPolicyBase(IEnumerable<PhoneCallEvent> events)
		{
			if (!events.Any()) throw new ArgumentException(nameof(events));

			this.events = events;
		}
		public virtual IEnumerable<PhoneCallEvent> GetAllRelatedEvents()
		{
			return events;
		}
	}
}
