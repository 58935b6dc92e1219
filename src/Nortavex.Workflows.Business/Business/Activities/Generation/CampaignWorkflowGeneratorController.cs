/*
 * Generates campaign activities for a workflow and passes the workflow instance id into email
 * generation. The constructor stores the id in a replacement dictionary. CallGenerateActivity
 * sends email templates to GenerateEmail with those replacements, and sends every other template
 * kind back to the base controller, which gets no workflow id.
 */
using System;
using System.Collections.Generic;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;

using Nortavex.Business.Activities.Generation.Generators;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.Templates;


namespace Nortavex.Business.Activities.Generation
{
    public class CampaignWorkflowGeneratorController : CampaignGeneratorController
    {
        /// <summary>
        /// The key Activity_WorkflowInstance_ID is the one SetCampaignWorkflowBookmark.Initialize
        /// reads from its replacements.
        /// </summary>
        Dictionary<string, object> m_AdditionalProperties;

        public CampaignWorkflowGeneratorController(Portal portal, long templateControllerID, long workflowInstanceId)
            : base(portal, templateControllerID)
        {
            m_AdditionalProperties = new Dictionary<string, object>();
            m_AdditionalProperties.Add("Activity_WorkflowInstance_ID", workflowInstanceId);
        }



        protected override Common.GenerationResult CallGenerateActivity(GenerationState targetObject, IActivityTemplate template, DBScript dbs)
        {
            Common.GenerationResult result = null;
            if (template.GeneratedBusinessObjectGuid.Equals(Constants.Activities.Objects.Email.Guid))
            {
                // The casts assume that the state and template match the email guid checked above;
                // a mismatched pair throws InvalidCastException.
                result = new GenerateEmail() { Replacements = m_AdditionalProperties }.CreateActivity((EmailGenerationState)targetObject, (EmailTemplate)template, dbs);
            }
            else
            {
                result = base.CallGenerateActivity(targetObject, template, dbs);
            }
            return result;
        }
    }
}
