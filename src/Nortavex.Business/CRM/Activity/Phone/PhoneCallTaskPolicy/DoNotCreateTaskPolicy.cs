/*
 * Policy for a caller's event group that needs no task: Execute adds nothing to the script, while
 * the group stays available through the base class.
 */
using System.Collections.Generic;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Business.CRM.Activity.Phone.PhoneCallTaskPolicy
{
	public class DoNotCreateTaskPolicy : PhoneCallTaskPolicyBase
	{
		public DoNotCreateTaskPolicy(IEnumerable<PhoneCallEvent> events) : base(events)
		{
		}

		public override void Execute(DBScript dbs)
		{
		}
	}
}
