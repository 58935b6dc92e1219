/*
 * Generates a single activity or document from a source business item, using a template chosen
 * through a TemplateSelector. GenerateActivity resolves the source item's BOID and picks a data
 * provider from the groups that BOID belongs to. It then builds a generation state from the
 * selector's template business object id, chooses the template language and hands the work to the
 * generator that matches the template's generated object GUID. All generation writes go into one
 * DBScript transaction that is executed once; serial letters returned as detached GUIDs are
 * performed only after that execution. The protected virtual lookups let derived controllers add
 * or replace cases.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using Nortavex.Business.Activities.Generation.Common;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.GenerationStates.DataProviders;
using Nortavex.Business.Activities.Generation.GenerationStates.Loaders;
using Nortavex.Business.Activities.Generation.Generators;
using Nortavex.Business.Activities.Generation.Templates;
using OblaTec.BW2Browser;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Activities.Generation
{

    public class ActivityGeneratorController
    {
        protected static TraceSource ts = new TraceSource("Business.Activities.Generation");

        protected TemplateSelector templateSelector;
        protected long preferredLanguageId;
        protected Portal portal;

        /// <summary>
        /// The selector is initialised here, so an invalid templateSelectorId fails at construction
        /// rather than at generation time. A preferredLanguageId of 0 means "use the source item's
        /// language" (see GenerateActivity).
        /// </summary>
        public ActivityGeneratorController(Portal portal, long templateSelectorId, long preferredLanguageId = 0)
        {
            this.templateSelector = new TemplateSelector();
            this.templateSelector.Init(templateSelectorId);
            this.preferredLanguageId = preferredLanguageId;
            this.portal = portal;
        }

        /// <summary>
        /// Maps the template's business object id to the loader for that activity kind; the first
        /// matching id wins. Any other id gives null.
        /// </summary>
        protected virtual GenerationState GetGenerationState(long templateBoId, IDataProvider dataProvider)
        {
            if (templateBoId == Constants.Activities.Objects.TaskTemplate.Id)
            {
                return new TaskGenerationStateLoader(dataProvider).CreateGenerationState();
            }
            else if (templateBoId == Constants.Activities.Objects.PhoneCallTemplate.Id)
            {
                return new PhoneCallGenerationStateLoader(dataProvider).CreateGenerationState();
            }
            else if (templateBoId == Constants.Activities.Objects.EmailTemplate.Id)
            {
                return new EmailGenerationStateLoader(dataProvider).CreateGenerationState();
            }
            else if(templateBoId == Constants.Activities.Objects.DocumentTemplate.Id)
            {
                return new DocumentGenerationStateLoader(dataProvider).CreateGenerationState();
            }
            else if (templateBoId == Constants.Activities.Objects.SmsTemplate.Id)
            {
                return new SmsGenerationStateLoader(dataProvider).CreateGenerationState();
            }
            return null;
        }

        /// <summary>
        /// The item is opened once and the provider is chosen by the first group, in this order,
        /// that contains the BOID; if none match, the result is null. The finally block closes the
        /// opened item on every path, including after a provider has been built from it and when a
        /// check throws, and skips the close when the item is null or already closed.
        /// </summary>
        protected virtual Business.Activities.Generation.GenerationStates.DataProviders.IDataProvider GetDataProvider(ItemUniqueId itemInfo)
        {

            BusinessItem item = null;
            try
            {
                item = portal.OpenItem(itemInfo.Id, itemInfo.Boid);

                if (Constants.Sales.Groups.SalesAndDebtorDocuments.IsMember(itemInfo.Boid))
                {
                    return new SalesDocumentDataProvider(item);
                }
                else if (Constants.Purchase.Groups.Documents.IsMember(itemInfo.Boid))
                {
                    return new PurchaseDocumentDataProvider(item);
                }
                else if (Constants.CustomerServices.Groups.ServiceOrder.IsMember(itemInfo.Boid))
                {
                    return new SupportRequestDataProvider(item);
                }
                else if (Constants.Activities.Groups.Activities.IsMember(itemInfo.Boid))
                {
                    return new ActivityDataProvider(item);
                }
                else if (Constants.Projects.Groups.Projects.IsMember(itemInfo.Boid))
                {
                    return new ProjectDataProvider(item);
                }
                return null;
            }
            finally
            {
                if (!BusinessItem.IsNullOrClosed(item))
                {
                    item.Close();
                }
            }
        }

        /// <summary>
        /// An id of 0 is rejected with an ArgumentException whose message is the parameter name.
        /// Otherwise the BOID is read from the portal and paired with the id, which GetDataProvider
        /// needs to open the item.
        /// </summary>
        protected ItemUniqueId GetGenerationStateData(long generationStateItemId)
        {
            if (generationStateItemId == 0)
            {
                throw new ArgumentException("generationStateItemId");
            }
            return new ItemUniqueId(generationStateItemId, portal.GetItemBOID(generationStateItemId));
        }

        /// <summary>
        /// Dispatches on the template's generated object GUID. The casts require the state and the
        /// template to be of the matching kind; a mismatch throws InvalidCastException. An
        /// unmatched GUID gives null, which GenerateActivity turns into an
        /// InvalidOperationException.
        /// </summary>
        protected virtual GenerationResult CallGenerateActivity(GenerationState generationState, IActivityTemplate template, DBScript dbs)
        {
            if (template.GeneratedBusinessObjectGuid == Constants.Activities.Objects.Email.Guid)
            {
                return new GenerateEmail().CreateActivity((EmailGenerationState)generationState, (EmailTemplate)template, dbs);
            }
            else if (template.GeneratedBusinessObjectGuid == Constants.Activities.Objects.Task.Guid)
            {
                return new GenerateTask().CreateActivity((TaskGenerationState)generationState, (TaskTemplate)template, dbs);
            }
            else if (template.GeneratedBusinessObjectGuid == Constants.Activities.Objects.TelephoneCall.Guid)
            {
                return new GeneratePhoneCall().CreateActivity((PhoneCallGenerationState)generationState, (PhoneCallTemplate)template, dbs);
            }
            else if (template.GeneratedBusinessObjectGuid == Constants.Activities.Objects.Sms.Guid)
            {
                return new GenerateSms().CreateActivity((SmsGenerationState)generationState, (SmsTemplate)template, dbs);
            }
            else if (template.GeneratedBusinessObjectGuid == Constants.DocumentManagement.Objects.Document.Guid)
            {
                return new GenerateDocument().CreateDocument((DocumentGenerationState)generationState, (DocumentTemplate)template, dbs);
            }
            return null;
        }

        /// <summary>
        /// Entry point: the source is identified only by its item id, and the BOID is resolved
        /// through GetGenerationStateData.
        /// </summary>
        public virtual void GenerateActivity(long generationStateItemId)
        {

            using (var dbs = portal.CreateDBScript())
            {
                // The transaction opened here is committed when dbs.Execute runs, so nothing the
                // generators add is written if an exception is thrown before that call.
                dbs.AddBeginTransaction();
                dbs.AddCommitAllTransactionsOnExecute();

                ItemUniqueId generationStateItemInfo = GetGenerationStateData(generationStateItemId);
                var listOfIds = new List<string>();

                Business.Activities.Generation.GenerationStates.DataProviders.IDataProvider dataProvider = GetDataProvider(generationStateItemInfo);

                // An unsupported source BOID stops generation before any template or state work is
                // done.
                if (dataProvider == null)
                {
                    throw new ArgumentException($"Business object id = {generationStateItemInfo.Id}, boid = {generationStateItemInfo.Boid} is not supported as source for activities generation");
                }

                var generationState = GetGenerationState(templateSelector.TemplateBusinessObjectId, dataProvider);
                // Language choice: with preferredLanguageId = 0 and a state LanguageId of 3, the
                // template is fetched for language 3; with preferredLanguageId = 5, language 5 is
                // used whatever the state holds.
                long shouldBeLanguage = preferredLanguageId;
                if (shouldBeLanguage == 0)
                {
                    shouldBeLanguage = generationState.LanguageId;
                }

                var template = templateSelector.GetTemplate(shouldBeLanguage);
                GenerationResult result = CallGenerateActivity(generationState, template, dbs);
                /****************************************************
                 * generate activity in selected language, if it failed the error state*/

                if (result == null) // activity can not be generated (invalid state)
                {
                    throw new InvalidOperationException("Activity cannot be generated for template generated object guid " + template.GeneratedBusinessObjectGuid);
                }

                else if (result.DetachedSerialLetterGuids.Count > 0)
                {
                    // The GUIDs are collected rather than acted on here, because serial letter
                    // creation runs after the script has been executed.
                    listOfIds.AddRange(result.DetachedSerialLetterGuids);
                }

                /****************************************************
                 * commit transaction, all activities wrote by GenerateActivity should be commited*/

                dbs.Execute();

                /****************************************************
                 * perform detached serial letter creation*/

                var gu = new GenerationUtilities();
                // Each collected GUID is processed in result order after dbs.Execute, still inside
                // the using block.
                foreach (var guid in listOfIds)
                {
                    gu.PerfromSerialLetter(guid);
                }
            }
        }
    }
}
