/*
 * Fills email states with the shared IDs plus every recipient address from the provider.
 */
using Nortavex.Business.Activities.Generation.GenerationStates.DataProviders;

namespace Nortavex.Business.Activities.Generation.GenerationStates.Loaders
{
	public class EmailGenerationStateLoader : GenerationStateLoader<EmailGenerationState>
	{
		public EmailGenerationStateLoader(IDataProvider dataProvider)
		{
			this.dataProvider = dataProvider;
		}

		protected override void FillGenerationStateProperties(EmailGenerationState generationState, IDataProvider dataProvider)
		{
            base.FillGenerationStateProperties(generationState, dataProvider);
            var mailAddresses = dataProvider.GetEmailTo();

			// A null sequence adds nothing; addresses are appended as they come, including nulls
			// or duplicates.
			if (mailAddresses != null)
			{
				foreach (var address in mailAddresses)
				{
					generationState.EmailTo.Add(address);
				}
			}
		}
    }
}
