/*
 * Task state with no fields beyond the shared base IDs.
 */
namespace Nortavex.Business.Activities.Generation.GenerationStates
{
    public class TaskGenerationState : GenerationState
    {
	}
}
