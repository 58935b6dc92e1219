/*
 * Task loader; only the shared IDs are copied, through the base fill step.
 */
using Nortavex.Business.Activities.Generation.GenerationStates.DataProviders;

namespace Nortavex.Business.Activities.Generation.GenerationStates.Loaders
{
	public class TaskGenerationStateLoader : GenerationStateLoader<TaskGenerationState>
	{
		public TaskGenerationStateLoader(IDataProvider dataProvider)
		{
			this.dataProvider = dataProvider;
		}
	}
}
