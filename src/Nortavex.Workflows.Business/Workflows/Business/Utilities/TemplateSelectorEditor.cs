/*
 * Base picker for activity template selectors. It browses the template selector object and offers
 * only selectors linked to the current workflow definition. Subclasses append a template kind
 * filter to this rule.
 */
using System;
using OblaTec.BW2Browser.Infos;
using Nortavex.Workflows.Controls;


namespace Nortavex.Workflows.Business.Utilities
{
    /// <summary>
    /// Property editor for template selectors
    /// </summary>
    public abstract class TemplateSelectorEditor  : PrimeGuidExpressionPropertyEditor
    {
        #region Constructors

        protected TemplateSelectorEditor()
        {

        }

        #endregion

        #region Properties
        /// <summary>
        /// Accessor to the browse guid of the template selectors
        /// </summary>
        protected override string BrowseGuid
        {
            get 
            { 
                return Nortavex.Business.Constants.Activities.Objects.TemplateSelector.Guid; 
            }
        }

        protected override string ValidationRuleSQL
        {
            get
            {
                string retval = "";
                if(base.ValidationRuleSQL != "")
                {
                    retval = base.ValidationRuleSQL + " AND ";
                }

                // Appends a subquery that keeps selectors with an item row for
                // m_WorkflowDefinition_ID, so this rule is never empty. With an empty base rule
                // and id 5, the result is "(ActivityTemplateSelector_ID IN (... = 5))".
                retval += "(ActivityTemplateSelector_ID IN (SELECT ActivityTemplateSelectorItem_ActivityTemplateSelector_ID FROM terpActivityTemplatesSelectorsItems WHERE ActivityTemplateSelectorItem_Item_ID = "
                    + this.m_WorkflowDefinition_ID + "))";

                return retval;
            }
        }

        #endregion
    }

}
