/*
 * Document state that adds nothing to the shared base IDs.
 */
namespace Nortavex.Business.Activities.Generation.GenerationStates
{
	public class DocumentGenerationState : GenerationState
    {
	}
}
