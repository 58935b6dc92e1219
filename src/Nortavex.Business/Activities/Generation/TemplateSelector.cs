/*
 * Loads a template selector and its templates from the database and returns the template matching
 * a language. Init reads the selector row and template rows through GetData and stores the
 * selector's business object id first. LoadTemplates then builds one template per language,
 * checking each against that id. GetTemplate looks up by language and falls back to the template
 * flagged as default, while CreateTemplate picks the template class by business object id before
 * the template loads its own data.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Tools;
using System;
using System.Collections.Generic;
using Nortavex.Business.Activities.Generation.Templates;

namespace Nortavex.Business.Activities.Generation
{
    /// <summary>
    /// Class that select on of the templates for the target object. At this moment no specific selection is achieved. We select just the template for the language of the target object.
    /// </summary>
    public class TemplateSelector
    {
        /// <summary>
        /// Keyed by language dimension id; each language holds at most one template.
        /// </summary>
        protected Dictionary<long, IActivityTemplate> templates;

        #region Properties
        public long Id { get; private set; }
        public string Name { get; private set; }
        public long TemplateBusinessObjectId { get; private set; }

        /// <summary>
        /// The default template for template selector.
        /// </summary>
        public IActivityTemplate DefaultTemplate { get; private set; }
        #endregion Properties

        public virtual void Init(long templateSelectorId)
        {
            Id = templateSelectorId;
            var data = GetData();
            // Only the first row of the selector query is read; every row of that query carries
            // the same selector name and business object id because it filters on one selector id.
            if(data[1].RowCount == 0)
            {
                throw new ArgumentException($"No template selector is found by id {templateSelectorId}");
            }
            TemplateBusinessObjectId = data[1].GetValueAsInt64(0, "ActivityTemplateSelector_BusinessObject_ID");
            Name = data[1].GetValueAsString(0, "ActivityTemplateSelector_Name");
            // TemplateBusinessObjectId is set before this call because LoadTemplates checks every
            // template against it.
            LoadTemplates(data[0]);
        }
        protected virtual void LoadTemplates(Table data)
        {
            templates = new Dictionary<long, IActivityTemplate>();
            // An empty table leaves the dictionary empty and DefaultTemplate unset, so every later
            // GetTemplate call throws.
            for (var i = 0; i <= data.RowCount - 1; i++)
            {
                //All datatypes have the same name for the properties.
                var templateID = data.GetValueAsInt64(i, "Template_ID");
                var templateBOID = data.GetValueAsInt64(i, "Template_BOID");
                var templateLANGID = data.GetValueAsInt64(i, "Template_Language_Dimension_ID");
                var templateIsDefault = data.GetValueAsBoolean(i, "Template_IsDefault");
                // A template of a different business object type than the selector aborts loading
                // of the whole selector.
                if(templateBOID != TemplateBusinessObjectId)
                {
                    throw new InvalidOperationException(string.Format("Selector {0} includes a template {1} with a wrong type. Expected boid {2}, actual {3}", Name, templateID, TemplateBusinessObjectId, templateBOID));
                }
                // Example: two rows with language 7 throw on the second row instead of replacing
                // the first.
                if(templates.ContainsKey(templateLANGID))
                {
                    var lex = new Nortavex.LocalizableException("MultipleActivityTemplatesForLanguage", "Multiple templates with the same language [{LanguageId}] are assigned to the template selector [{selectorName}].");
                    lex.LocalizableMessage.SetString("selectorName", Name);
                    lex.LocalizableMessage.SetId("LanguageId", templateLANGID);
                    throw lex;
                }
                var template = GetTemplate(templateID, TemplateBusinessObjectId);
                templates.Add(templateLANGID, template);
                // If several rows are flagged default, the last one read wins.
                if(templateIsDefault)
                {
                    DefaultTemplate = template;
                }
            }
        }

        /// <summary>
        /// A template for language is expected to be found. 
        /// If no template is found by this language then either the default template is returned
        /// or an exception is thrown.
        /// </summary>
        public IActivityTemplate GetTemplate(long languageId)
        {
            // Example: with templates for languages 1 and 2 and the language 2 template as
            // default, a request for language 3 returns the language 2 template.
            if(templates.ContainsKey(languageId))
            {
                return templates[languageId];
            }
            if(DefaultTemplate != null)
            {
                return DefaultTemplate;
            }
            var lex = new Nortavex.LocalizableException("ActivityTemplateNotFoundForLanguage", "Selector [{selectorName}] has no template for language [{LanguageId}]");
            lex.LocalizableMessage.SetString("selectorName", Name);
            lex.LocalizableMessage.SetId("LanguageId", languageId);
            throw lex;
        }
        protected virtual Table[] GetData()
        {
            string[] sqlQueries;
            sqlQueries = new string[2];
            // UNION ALL keeps duplicates, so a language assigned in both tables reaches the
            // duplicate check in LoadTemplates.
            sqlQueries[0] = @"SELECT ActivityTemplate_ID As Template_ID, ActivityTemplate_BOID AS Template_BOID, ActivityTemplate_Language_Dimension_ID AS Template_Language_Dimension_ID, ActivityTemplate_IsDefault AS Template_IsDefault
FROM terpActivitiesTemplates
WHERE ActivityTemplate_ActivityTemplateSelector_ID = " + Id + Environment.NewLine + @"UNION ALL
SELECT DocumentTemplate_ID As Template_Id, DocumentTemplate_BOID AS Template_BOID, DocumentTemplate_Language_Dimension_ID AS Template_Language_Dimension_ID, DocumentTemplate_IsDefault AS Template_IsDefault
FROM terpDocumentsTemplates
WHERE DocumentTemplate_ActivityTemplateSelector_ID = " + Id;
            sqlQueries[1] = "SELECT ActivityTemplateSelector_Name, ActivityTemplateSelector_BusinessObject_ID FROM terpActivityTemplatesSelectors LEFT JOIN terpActivityTemplatesSelectorsItems ON ActivityTemplateSelectorItem_ActivityTemplateSelector_ID = ActivityTemplateSelector_ID WHERE ActivityTemplateSelector_ID = " + Id;
            // Both queries run in one GetTables call through Portal.CurrentInstance; Init reads
            // index 0 as the templates and index 1 as the selector.
            return Portal.CurrentInstance.GetTables(sqlQueries);
        }
        protected virtual IActivityTemplate GetTemplate(long templateId, long templateBoid)
        {
            // The concrete type comes from the business object id, then the template loads its own
            // data by id.
            var template = CreateTemplate(templateBoid);
            template.Init(templateId);
            return template;
        }
        protected virtual IActivityTemplate CreateTemplate(long templateBoid)
        {
            // Each supported business object id maps to one template class; any other id throws
            // NotImplementedException.
            if (templateBoid == Constants.Activities.Objects.TaskTemplate.Id)
            {
                return new TaskTemplate();
            }
            if (templateBoid == Constants.Activities.Objects.PhoneCallTemplate.Id)
            {
                return new PhoneCallTemplate();
            }
            if (templateBoid == Constants.Activities.Objects.EmailTemplate.Id)
            {
                return new EmailTemplate();
            }
            if (templateBoid == Constants.Activities.Objects.SmsTemplate.Id)
            {
                return new SmsTemplate();
            }
            if (templateBoid == Constants.Activities.Objects.DocumentTemplate.Id)
            {
                return new DocumentTemplate();
            }
            throw new NotImplementedException(string.Format("Template cannot be created for object guid {0}", templateBoid));
        }
    }
}
