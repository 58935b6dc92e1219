/*
 * Phone call state; its number is later written into Activity_To.
 */
namespace Nortavex.Business.Activities.Generation.GenerationStates
{
	public class PhoneCallGenerationState : GenerationState
    {
		public string PhoneNumber
		{
			get;
			set;
		}
    }
}
