/*
 * Builds SMS states with the shared IDs, appending each mobile number from the provider to SmsTo.
 */
using Nortavex.Business.Activities.Generation.GenerationStates.DataProviders;

namespace Nortavex.Business.Activities.Generation.GenerationStates.Loaders
{
	public class SmsGenerationStateLoader: GenerationStateLoader<SmsGenerationState>
	{
		public SmsGenerationStateLoader(IDataProvider dataProvider)
		{
			this.dataProvider = dataProvider;
		}

		protected override void FillGenerationStateProperties(SmsGenerationState generationState, IDataProvider dataProvider)
		{
            base.FillGenerationStateProperties(generationState, dataProvider);
            var mobilePhoneList = dataProvider.GetSmsTo();

			// A null list adds nothing, and SmsTo keeps the empty list created by the state's
			// constructor.
			if (mobilePhoneList != null)
			{
				foreach (var mobilePhone in mobilePhoneList)
				{
					generationState.SmsTo.Add(mobilePhone);
				}
			}
		}
    }
}
