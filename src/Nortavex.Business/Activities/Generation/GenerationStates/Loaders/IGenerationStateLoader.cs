/*
 * Contract for building a filled generation state of type T.
 */
namespace Nortavex.Business.Activities.Generation.GenerationStates.Loaders
{
	public interface IGenerationStateLoader<T> where T : GenerationState, new()
	{
		T CreateGenerationState();
	}
}
