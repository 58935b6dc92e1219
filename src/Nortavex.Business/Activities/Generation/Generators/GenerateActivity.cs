/*
 * Builds an activity business item from a template in two passes and writes it into a database
 * script. CreateActivity first sets the plain context and template values. Only when the template
 * holds placeholders does it gather replacement values; these go to a placeholder service, which
 * the second pass uses to resolve assignees and, in subclasses, text and dates. The script
 * overload saves the item and then adds one relation item per template relation, each pointing
 * back at the new activity. Subclasses change the passes through the virtual setters and the
 * placeholder check, and AddAttachments copies template files for generators whose activities
 * carry them.
 */
using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.Business.Activities.Generation.Common;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.Templates;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using Nortavex.BW2Client.Extensions;
using ActivityTemplate = Nortavex.Business.Activities.Generation.Templates.ActivityTemplate;
using Constants = Nortavex.Business.Constants;

namespace Nortavex.Business.Activities.Generation.Generators
{
    /// <summary>
    /// Provides a base logic to generate a activity using given template and additional information about the generation context.
    /// </summary>
    /// <typeparam name="TState">A state describing the current context of the generation</typeparam>
    /// <typeparam name="TActivity">The activity type to generate</typeparam>
    /// <typeparam name="TTemplate">The template used for generation</typeparam>
    public abstract class GenerateActivity<TState, TActivity, TTemplate>
        where TState : GenerationState
        where TActivity : ActivityBase
        where TTemplate : ActivityTemplate
    {
        protected static TraceSource ts = new TraceSource("Business.Activities.Generation");

        /// <summary>
        /// Creates the activity item.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <returns>A activity item.</returns>
        public virtual TActivity CreateActivityItem(TTemplate template)
        {
            // The object type comes from the template's GeneratedBusinessObjectGuid, so each
            // template subclass decides what is created; if that type does not match TActivity,
            // the explicit cast throws InvalidCastException.
            return (TActivity)Portal.CurrentInstance.CreateItem(template.GeneratedBusinessObjectGuid, true);
        }

        /// <summary>
        /// Generates the activity.
        /// </summary>
        /// <param name="generationState">State of the generation.</param>
        /// <param name="template">The template.</param>
        /// <returns>A generated activity.</returns>
        public virtual TActivity CreateActivity(TState generationState, TTemplate template)
        {
            TActivity bi = this.CreateActivityItem(template);

            // The first pass runs before LoadReplacementData, which receives this same item, so
            // the context ids and dimensions are already on it when replacement values are
            // gathered.
            this.SetActivityProperties(bi, generationState, template);

            // Stays empty when the template has no placeholders; the service is still created and
            // initialized with it, so the second pass always has a service to call.
            Dictionary<string, object> replacementData = new Dictionary<string, object>();
            if (this.NeedReplacementData(template, bi))
            {
                replacementData = this.LoadReplacementData(template, bi, generationState);
            }

            IPlaceholderService service = new PlaceholderService();
            // The invariant culture is passed rather than the thread's current culture.
            service.Init(replacementData, CultureInfo.InvariantCulture);

            this.SetActivityProperties(bi, generationState, template, service);

            return bi;
        }

        /// <summary>
        /// Generates the activity.
        /// </summary>
        /// <param name="generationState">State of the generation.</param>
        /// <param name="template">The template.</param>
        /// <param name="dbs">The database script to use.</param>
        public virtual GenerationResult CreateActivity(TState generationState, TTemplate template, DBScript dbs)
        {
            // Order matters: the item is built completely and saved into the script, and only then
            // are relation items added, which reference it through its unique id; the result
            // carries the new item's GUID.
            TActivity bi = this.CreateActivity(generationState, template);

            bi.SaveAndCloseToDBScript(dbs);

            this.AddRelations(template, bi, dbs);

            return new GenerationResult(bi.GUID);
        }

        protected virtual void SetActivityProperties(TActivity bi, TState generationState, TTemplate template)
        {
            // Activity_Item_ID starts as the context item id and is overwritten further down when
            // the state refers to a parent activity; for example Id 500 with ActivityId 0 keeps
            // 500.
            bi.Properties["Activity_Item_ID"].Value = generationState.Id;
            bi.Properties["Activity_Campaign_Activity_ID"].Value = template.Id;
            bi.Properties["Activity_Project_ID"].Value = generationState.ProjectId;
            bi.Properties["Activity_Account_ID"].Value = generationState.AccountId;
            bi.Properties["Activity_AccountContact_ID"].Value = generationState.AccountContactId;

            bi.Properties["Activity_Priority_Dimension_ID"].Value = template.PriorityDimensionId;
            bi.Properties["Activity_Flag_Dimension_ID"].Value = template.FlagDimensionId;

            // Zero is treated as no project account; the campaign flag and project account link
            // are then left at the new item's defaults.
            if (generationState.ProjectAccountId != 0)
            {
                bi.Properties["Activity_CampaignGenerated"].Value = true;
                bi.Properties["Activity_ProjectAccount_ID"].Value = generationState.ProjectAccountId;
            }

            // Likewise a zero ActivityId skips the parent activity link and keeps the context id
            // in Activity_Item_ID.
            if (generationState.ActivityId != 0)
            {
                bi.Properties["Activity_Activity_ID"].Value = generationState.ActivityId;
                bi.Properties["Activity_Item_ID"].Value = generationState.ActivityItemId;
            }
        }

        /// <summary>
        /// Second pass, called only after the placeholder service is initialized. Each assignee is
        /// resolved through the service, so it can come from the replacement data instead of a
        /// fixed value; keywords and private dimension are copied unchanged.
        /// </summary>
        protected virtual void SetActivityProperties(TActivity bi, TState generationState, TTemplate template, IPlaceholderService placeholderService)
        {
            // assignees
            bi.Properties["Activity_AssignedTo_Team_ID"].Value = template.AssignedToTeam.GetValue(placeholderService);
            bi.Properties["Activity_AssignedTo_Personnel_ID"].Value = template.AssignedToPersonnel.GetValue(placeholderService);
            bi.Properties["Activity_AssignedFrom_Personnel_ID"].Value = template.AssignedFromPersonnel.GetValue(placeholderService);

            bi.Properties["Activity_Keywords"].Value = template.Keywords;
            bi.Properties["Activity_Private_Dimension_ID"].Value = template.PrivateDimensionId;
        }

        /// <summary>
        /// Decides whether LoadReplacementData runs at all. It checks subject, text and the three
        /// assignee placeholders, and the null-conditional access makes a missing assignee field
        /// count as no placeholder. Subclasses that resolve more fields extend this check, or those
        /// fields would be resolved against an empty dictionary.
        /// </summary>
        protected virtual bool NeedReplacementData(TTemplate template, TActivity bi)
        {
            if (this.ContainsPlaceholder(template.Subject)
                || this.ContainsPlaceholder(template.Text)
                || this.ContainsPlaceholder(template.AssignedToTeam?.Placeholder)
                || this.ContainsPlaceholder(template.AssignedToPersonnel?.Placeholder)
                || this.ContainsPlaceholder(template.AssignedFromPersonnel?.Placeholder))
            {
                return true;
            }

            return false;
        }

        protected bool ContainsPlaceholder(string txt)
        {
            // A placeholder is recognised only by the opening "[{" marker: "Dear [{Name}]" gives
            // true, while "Dear customer", an empty string or null give false.
            return !string.IsNullOrEmpty(txt) && txt.IndexOf("[{") > -1;
        }

        /// <summary>
        /// Loads the current field values from the template document / item and the context item.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <param name="bi">The bi.</param>
        /// <param name="generationState">State of the generation.</param>
        protected virtual Dictionary<string, object> LoadReplacementData(TTemplate template, TActivity bi, TState generationState)
        {
            // The template's replacement definition and language are filled into a read-only
            // document info bound to the new item; its table, if any, supplies the first set of
            // values.
            OblaTec.BusinessSuite.BusinessSuiteBase.DocumentInfo docInfo = new OblaTec.BusinessSuite.BusinessSuiteBase.DocumentInfo();
            docInfo.Edit = false;
            docInfo.BItem = bi;
            OblaTec.BusinessSuite.BusinessSuiteBase.FillDocumentInfos(docInfo, template.Replacements, template.LanguageID);

            Dictionary<string, object> replacements = new Dictionary<string, object>();
            if (docInfo.Table != null)
            {
                // Each column name becomes a key with its value from row 0 only; further rows are
                // ignored.
                for (int i = 0; i <= docInfo.Table.Columns.Count - 1; i++)
                {
                    replacements.Add(docInfo.Table.Columns.get_Column(i).Name, docInfo.Table.GetValue(0, i));
                }
            }

            // Fill the context item fields.
            if (generationState.Id != 0)
            {
                // Runs only when the state names a context item (Id not 0). The item is opened
                // read-only and is closed in the finally block even if reading its properties
                // throws.
                BusinessItem item = null;
                try
                {
                    item = Portal.CurrentInstance.OpenItem(generationState.Id, BusinessItem.OpenStyle.OpenReadOnly, null);
                    foreach (BusinessProperty prop in item.Properties.GetProperties())
                    {
                        // Existing keys win: a context property whose name already came from the
                        // document table is skipped, so template values take precedence over
                        // context values.
                        if (!replacements.ContainsKey(prop.Name))
                        {
                            replacements.Add(prop.Name, prop.Value);
                        }
                    }
                }
                finally
                {
                    if (!BusinessItem.IsNullOrClosed(item))
                    {
                        item.Close();
                    }
                }
            }

            // Added last and only when neither source supplied it; DateTime.Today is the local
            // date at midnight.
            if (!replacements.ContainsKey("CurrentDate"))
            {
                replacements.Add("CurrentDate", DateTime.Today);
            }

            return replacements;
        }

        /// <summary>
        /// Adds the relations.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <param name="bi">The bi.</param>
        /// <param name="dbs">The database script.</param>
        protected void AddRelations(TTemplate template, BusinessItem bi, DBScript dbs)
        {
            // One relation item per template relation, each saved into the same script; with no
            // relations nothing is written.
            for (int i = 0; i < template.Relations.Count; i++)
            {
                BusinessItem relationItem = Portal.CurrentInstance.CreateItem(Nortavex.Business.Constants.Common.Objects.AdditionalRelation.Guid, true);
                // The activity is referenced by a ResolveID built from its UniqueId, not by a
                // database id.
                relationItem.Properties["ItemAdditionalRelation_Item_ID"].Value = new OblaTec.BW2Browser.BusinessObjects.ResolveID(bi.UniqueId);
                relationItem.Properties["ItemAdditionalRelation_Related_Item_ID"].Value = template.Relations[i].RelatedItemId;
                relationItem.Properties["ItemAdditionalRelation_Priority_Dimension_ID"].Value = template.Relations[i].PriorityDimensionId;
                relationItem.Properties["ItemAdditionalRelation_Flag_Dimension_ID"].Value = template.Relations[i].FlagDimensionId;
                relationItem.Properties["ItemAdditionalRelation_Remarks"].Value = template.Relations[i].Remarks;
                relationItem.SaveAndCloseToDBScript(dbs);
            }
        }

        /// <summary>
        /// Adds the attachments.
        /// </summary>
        /// <param name="template">The template.</param>
        /// <param name="attachmentParent">The attachment parent.</param>
        /// <param name="dbs">The database script.</param>
        /// <returns>
        /// The list of guids of the detached serial letter attachments generated in the dbs.
        /// </returns>
        protected List<string> AddAttachments(TTemplate template, IAttachmentParent attachmentParent, DBScript dbs)
        {
            // For each template attachment, creates one attachment item under the given parent,
            // owned by the current user. It copies that attachment's metadata and always marks the
            // item as public and as an attachment.
            List<string> guids = new List<string>();
            for (int i = 0; i < template.Attachments.Count; i++)
            {
                AttachmentItem attachmentItem = Application.CurrentInstance.FileManager.AttachmentManager.CreateAttachmentItem(attachmentParent, true, null);
                attachmentItem.Owner = Portal.CurrentInstance.User.ID;

                BusinessItem ai = attachmentItem.BusinessItem;

                ai.Properties["Document_Name"].Value = template.Attachments[i].Name;
                ai.Properties["Document_Type"].Value = template.Attachments[i].Type;
                ai.Properties["Document_Size"].Value = template.Attachments[i].Size;
                ai.Properties["Document_Private_Dimension_ID"].Value = Nortavex.Business.Constants.DocumentManagement.Dimensions.DocumentSecurityPublic.Id;
                ai.Properties["Document_Language_Dimension_ID"].Value = template.Attachments[i].LanguageId;
                ai.Properties["Document_Subject"].Value = template.Attachments[i].Subject;
                ai.Properties["Document_IsAttachment"].Value = true;
                ai.Properties["Document_WordAutomationConfigurationXML"].Value = template.Attachments[i].WordAutomationConfigurationXml;
                ai.Properties["Document_SerialLetter_Status_Dimension_ID"].Value = template.Attachments[i].SerialLetterStatusDimensionId;

                // The attachment item is saved into the script before its file is copied from the
                // template attachment's GUID to the new item's GUID within the same script.
                ai.SaveAndCloseToDBScript(dbs);

                Portal.CurrentInstance.FileServer.CopyDBFile(template.Attachments[i].Guid, ai.GUID, true, dbs);

                // Only attachments with the detached serial letter status are collected, so the
                // returned list is empty when there are none.
                if (template.Attachments[i].SerialLetterStatusDimensionId == OblaTec.BusinessSuite.Documents.DocumentBase.SerialLetterStatus.ID.Detached)
                {
                    guids.Add(ai.GUID);
                }
            }

            return guids;
        }
    }
}
