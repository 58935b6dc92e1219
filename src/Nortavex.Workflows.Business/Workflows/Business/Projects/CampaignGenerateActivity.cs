/*
 * Generates a campaign activity for one campaign target from a workflow. Execute resolves the
 * template selector guid to an id, maps the workflow instance guid to its item id, and passes both
 * to CampaignWorkflowGeneratorController, which gives the instance id only to email templates. The
 * four sealed subclasses differ only in the property editor attached to TemplateSelectorGuid,
 * which limits the selectors offered at design time.
 */
using System;
using System.Activities;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using OblaTec.BW2Browser.BusinessObjects;

using Nortavex.ObjectModel;
using Nortavex.Workflows.Business.Utilities;
using System.ComponentModel;
using System.Activities.Presentation.PropertyEditing;
using Nortavex.Workflows;

namespace Nortavex.Workflows.Business.Projects
{
    public abstract class CampaignGenerateActivity : CodeActivity
    {
        /// <summary>
        /// Campaign target id passed to GenerateActivity.
        /// </summary>
        [RequiredArgument]
        public InArgument<long> ProjectAccountId { get; set; }

        /// <summary>
        /// Virtual so each subclass can replace the editor attribute with one filtered to its
        /// template kind.
        /// </summary>
        [Editor(typeof(TemplateSelectorEditor), typeof(DialogPropertyValueEditor))]
        public virtual InArgument<string> TemplateSelectorGuid { get; set; }

        protected override void Execute(CodeActivityContext context)
        {
            long projectAccountID = this.ProjectAccountId.Get(context);

            long templateControllerID = 0;
            string templateSelectorGUID = this.TemplateSelectorGuid.Get(context);

            if (!string.IsNullOrEmpty(templateSelectorGUID))
            {
                templateControllerID = Portal.CurrentInstance.GetItemIDbyGUID(templateSelectorGUID);
            }
            else
            {
                // An empty or missing selector guid throws before anything is generated.
                throw new ArgumentException("Activity template selector is not defined");
            }

            Guid workflowInstanceId = context.WorkflowInstanceId;
            // Item id of this workflow instance, later used as the Activity_WorkflowInstance_ID
            // replacement.
            ItemUniqueId instanceId = WorkflowCreator.CurrentInstance.GetInstanceID(workflowInstanceId);


            Nortavex.Business.Activities.Generation.ActivityGeneratorController generatorController = new Nortavex.Business.Activities.Generation.CampaignWorkflowGeneratorController(Portal.CurrentInstance, templateControllerID, instanceId.Id);
            generatorController.GenerateActivity(projectAccountID);
        }
    }

    /// <summary>
    /// Offers only document template selectors.
    /// </summary>
    public sealed class CampaignGenerateDocument : CampaignGenerateActivity
    {
        [Editor(typeof(DocumentTemplateSelectorEditor), typeof(DialogPropertyValueEditor))]
        public override InArgument<string> TemplateSelectorGuid { get; set; }
    }

    public sealed class CampaignGenerateEmail : CampaignGenerateActivity
    {
        [Editor(typeof(EmailTemplateSelectorEditor), typeof(DialogPropertyValueEditor))]
        public override InArgument<string> TemplateSelectorGuid { get; set; }
    }

    public sealed class CampaignGenerateTask : CampaignGenerateActivity
    {
        [Editor(typeof(TaskTemplateSelectorEditor), typeof(DialogPropertyValueEditor))]
        public override InArgument<string> TemplateSelectorGuid { get; set; }
    }

    public sealed class CampaignGeneratePhoneCall : CampaignGenerateActivity
    {
        [Editor(typeof(PhoneCallTemplateSelectorEditor), typeof(DialogPropertyValueEditor))]
        public override InArgument<string> TemplateSelectorGuid { get; set; }
    }
}
