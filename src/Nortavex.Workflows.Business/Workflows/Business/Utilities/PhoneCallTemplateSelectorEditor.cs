/*
 * Template selector picker that offers only selectors for phone call templates, applied on top of
 * the workflow filter from TemplateSelectorEditor.
 */
using System.Activities.Presentation.PropertyEditing;

using Nortavex.Workflows.Controls;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;

namespace Nortavex.Workflows.Business.Utilities
{
    /// <summary>
    /// Property editor for template selectors used for phone call
    /// </summary>
    public class PhoneCallTemplateSelectorEditor : TemplateSelectorEditor
    {
        #region Constructors


        #endregion

        #region Properties

        protected override string ValidationRuleSQL
        {
            get
            {
                string retval = "";
                // The base rule from TemplateSelectorEditor is never empty, so the AND is always
                // added.
                if (base.ValidationRuleSQL != "")
                {
                    retval = base.ValidationRuleSQL + " AND ";
                }
                // With a phone call template id of 17, this gives "(workflow filter) AND
                // (ActivityTemplateSelector_BusinessObject_ID = 17)".
                retval += "(ActivityTemplateSelector_BusinessObject_ID = " + Portal.CurrentInstance.GetItemIDbyGUID(Nortavex.Business.Constants.Activities.Objects.PhoneCallTemplate.Guid) + ")";

                return retval;
            }
        }

        #endregion
    }

}
