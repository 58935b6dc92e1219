/*
 * Generates phone call activities through the shared task and phone call generator, adding only
 * the target number.
 */
using OblaTec.BusinessSuite.Activities;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.Templates;
using Nortavex.BW2Client.Extensions;

using OblaTec.BW2Browser.BusinessObjects;

using PhoneCallTemplate = Nortavex.Business.Activities.Generation.Templates.PhoneCallTemplate;
namespace Nortavex.Business.Activities.Generation.Generators
{
	public class GeneratePhoneCall : GenerateTaskPhoneCallActivity<PhoneCallGenerationState, TelephoneCall, PhoneCallTemplate>
	{

		protected override void SetActivityProperties(TelephoneCall bi, PhoneCallGenerationState generationState, PhoneCallTemplate template)
		{
			// The base properties are set first, so the Activity_To value assigned afterward is
			// the one that stays on the item.
			base.SetActivityProperties(bi, generationState, template);

			bi.Properties["Activity_To"].Value = generationState.PhoneNumber;
		}
	}
}
