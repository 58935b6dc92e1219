/*
 * Builds phone call states: the base fill copies the shared IDs, then the provider's single phone
 * number is copied, null included.
 */
using Nortavex.Business.Activities.Generation.GenerationStates.DataProviders;

namespace Nortavex.Business.Activities.Generation.GenerationStates.Loaders
{
	public class PhoneCallGenerationStateLoader : GenerationStateLoader<PhoneCallGenerationState>
	{
		public PhoneCallGenerationStateLoader(IDataProvider dataProvider)
		{
			this.dataProvider = dataProvider;
		}
		protected override void FillGenerationStateProperties(PhoneCallGenerationState generationState, IDataProvider dataProvider)
		{
            base.FillGenerationStateProperties(generationState, dataProvider);
            generationState.PhoneNumber = dataProvider.GetPhoneNumber();
        }
    }
}
