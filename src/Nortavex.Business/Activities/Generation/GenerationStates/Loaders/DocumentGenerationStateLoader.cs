/*
 * Document loader; it only stores the provider, so the base step fills just the shared IDs.
 */
using Nortavex.Business.Activities.Generation.GenerationStates.DataProviders;

namespace Nortavex.Business.Activities.Generation.GenerationStates.Loaders
{
	public class DocumentGenerationStateLoader : GenerationStateLoader<DocumentGenerationState>
	{
		public DocumentGenerationStateLoader(IDataProvider dataProvider)
		{
			this.dataProvider = dataProvider;
		}
	}
}
