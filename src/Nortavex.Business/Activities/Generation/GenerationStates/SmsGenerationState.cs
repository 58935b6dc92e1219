/*
 * SMS state whose recipient list starts empty; only subclasses can replace it.
 */
using System.Collections.Generic;

namespace Nortavex.Business.Activities.Generation.GenerationStates
{
	public class SmsGenerationState : GenerationState
	{
		public ICollection<string> SmsTo
		{
			get;
			protected set;
		}
		public SmsGenerationState()
		{
			SmsTo = new List<string>();
		}
	}
}
