/*
 * Contract for objects that produce a generation state of type T.
 */
namespace Nortavex.Business.Activities.Generation.GenerationStates.Loaders
{
    public interface IGenerationStateLoader<T>
        where T : GenerationState
    {
        T CreateGenerationState();
    }
}
