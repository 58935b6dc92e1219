/*
 * Generates task activities: all behavior comes from the shared task and phone call generator,
 * typed with the task state, the ActivityBase item and the task template.
 */
using OblaTec.BusinessSuite.Activities;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.Templates;
using Nortavex.BW2Client.Extensions;

using OblaTec.BW2Browser.BusinessObjects;

using TaskTemplate = Nortavex.Business.Activities.Generation.Templates.TaskTemplate;
namespace Nortavex.Business.Activities.Generation.Generators
{
	public class GenerateTask : GenerateTaskPhoneCallActivity<TaskGenerationState, ActivityBase, TaskTemplate>
    {

    }
}
