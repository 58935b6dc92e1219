/*
 * Generates an email activity for a customer service case from a template selector, inside a
 * workflow. Execute fills in whatever the caller did not pass: it builds its own transactional
 * DBScript when none is given, and it opens the case by CaseId when no case object is given.
 * GenerateEmailActivity then chooses the template by the recipient's language and adds the
 * workflow instance id as a replacement. Only a script or case the activity created itself is
 * executed, disposed or closed here; supplied ones are left to the caller.
 */
using System;
using System.Activities;
using System.Collections.Generic;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;

using OblaTec.BusinessSuite.Cases;
using Nortavex.ObjectModel;
using Nortavex.Business.Activities.Generation;
using Nortavex.Business.Activities.Generation.Generators;
using Nortavex.Business.Activities.Generation.GenerationStates;
using Nortavex.Business.Activities.Generation.Templates;
using Nortavex.Workflows.Business.Utilities;
using System.ComponentModel;
using System.Activities.Presentation.PropertyEditing;
using Nortavex.Workflows;


namespace Nortavex.Workflows.Business.CustomerService
{
    public class CreateCustomerServiceEmail : CodeActivity
    {
        #region Properties
        
        /// <summary>
        /// Explicit recipient. When it is empty, CustomerServiceEmailGenerationState looks up the
        /// contact or account address instead.
        /// </summary>
        public InArgument<string> EmailTo { get; set; }
        /// <summary>
        /// Read only when CaseObject is null.
        /// </summary>
        public InArgument<long> CaseId { get; set; }
        /// <summary>
        /// Good to be used when there is already a case object or dbscript
        /// DBScript is a necessity if this object is provided, so that the activity
        /// generates emails without saving the object or executing the dbscript
        /// </summary>
        public InArgument<object> CaseObject { get; set; }
        /// <summary>
        /// When this is null, Execute creates, executes and disposes its own script. When it is
        /// supplied, the email is only added to it, and the caller must execute it.
        /// </summary>
        public InOutArgument<object> DBScript { get; set; }

        /// <summary>
        /// Picker restricted to email template selectors of the current workflow.
        /// </summary>
        [Editor(typeof(EmailTemplateSelectorEditor), typeof(DialogPropertyValueEditor))]
        public InArgument<string> TemplateSelectorGuid { get; set; }
        #endregion

        #region Methods

        /// <summary>
        /// Builds the generation state, picks the template for its language, attaches the workflow
        /// instance id, and adds the generated email to dbs without executing it.
        /// </summary>
        protected virtual void GenerateEmailActivity(CodeActivityContext context, DBScript dbs, BusinessItem biCase, string emailTo, long templateId)
        {
            TemplateSelector emailSelector = new TemplateSelector();
            emailSelector.Init(templateId);
            CustomerServiceEmailGenerationState genState = new CustomerServiceEmailGenerationState(biCase, emailTo);

            GenerateEmail generateObject = new GenerateEmail();
            // LanguageId is set only when the address came from the account lookup. With an
            // explicit emailTo, the state keeps whatever language it starts with.
            EmailTemplate template = (EmailTemplate)emailSelector.GetTemplate(genState.LanguageId);

            Guid guid = context.WorkflowInstanceId;
            ItemUniqueId instanceId = WorkflowCreator.CurrentInstance.GetInstanceID(guid);
            Dictionary<string, object> values = new Dictionary<string, object>();
            // Same key that SetCampaignWorkflowBookmark.Initialize reads, so external input
            // actions in the email can find this workflow instance.
            values.Add("Activity_WorkflowInstance_ID", instanceId.Id);
            generateObject.Replacements = values;


            generateObject.CreateActivity(genState, template, dbs);
        }

        protected override void Execute(CodeActivityContext context)
        {
            DBScript autoDbs = (DBScript)this.DBScript.Get(context);
            BusinessItem caseObject = (BusinessItem)this.CaseObject.Get(context);
            
            string emailTo = this.EmailTo.Get(context);

            // True means this activity owns the script and must execute and dispose it.
            bool autoExecuteDBScript = autoDbs == null;
            if (autoExecuteDBScript)
            {
                //create transactional dbscript so that 
                //if something fails all data is rolled back
                autoDbs = Portal.CurrentInstance.CreateDBScript();
                autoDbs.AutomaticCacheUpdate = false;
                autoDbs.SuppressServerEvents = true;
                autoDbs.AddBeginTransaction();
                autoDbs.AddCommitAllTransactionsOnExecute();
            }

            // True means the case was opened here and must be closed here, including on failure.
            bool autoCloseCase = caseObject == null;
            if (autoCloseCase)
            {
                caseObject = Portal.CurrentInstance.OpenItem(this.CaseId.Get(context), BusinessItem.OpenStyle.Normal);
            }

            try
            {
                long templateId = 0;

                string templateSelectorGUID = this.TemplateSelectorGuid.Get(context);

                if (!string.IsNullOrEmpty(templateSelectorGUID))
                {
                    // Any lookup failure is replaced by an ArgumentException naming the guid and
                    // the activity's DisplayName.
                    try
                    {
                        templateId = Portal.CurrentInstance.GetItemIDbyGUID(templateSelectorGUID);
                    }
                    catch
                    {
                        throw new ArgumentException(string.Format("Invalid activity template selector guid [{0}]" +
                            " is used in customer service email generation activity [{1}]", templateSelectorGUID, DisplayName));
                    }
                }
                else
                {
                    // A missing selector throws before any email is generated.
                    throw new ArgumentException(string.Format("Activity template selector is not defined in customer service email generation activity [{0}]", DisplayName));
                }

                GenerateEmailActivity(context, autoDbs, caseObject, emailTo, templateId);

                // Setting autoDbs to null after executing stops the finally block from disposing
                // it a second time.
                if (autoExecuteDBScript)
                {
                    autoDbs.Execute();
                    autoDbs.Dispose();
                    autoDbs = null;
                }

                if (autoCloseCase)
                {
                    caseObject.Close();
                }
            }
            finally
            {
                // Reached only when something threw before the normal execute. The script is
                // disposed unexecuted, so nothing it holds is committed.
                if(autoExecuteDBScript && autoDbs != null)
                {
                    autoDbs.Dispose();
                    autoDbs = null;
                }

                // On success the case is already closed, so the IsClosed check prevents a second
                // Close.
                if(autoCloseCase)
                {
                    if(caseObject != null && !caseObject.IsClosed)
                        caseObject.Close();
                }
            }
        }

        /// <summary>
        /// Generation state filled from the case's account, contact, project and personnel
        /// properties.
        /// </summary>
        public class CustomerServiceEmailGenerationState : EmailGenerationState
        {
            public CustomerServiceEmailGenerationState(BusinessItem biCase, string emailTo)
            {
                this.Id = biCase.ID;
                this.AccountId = biCase.Properties["Case_Account_ID"].ValueAsInt64;
                this.AccountContactId = biCase.Properties["Case_AccountContact_ID"].ValueAsInt64;
                this.ProjectId = biCase.Properties["Case_Project_ID"].ValueAsInt64;
                this.PersonnelId = biCase.Properties["Case_Personnel_ID"].ValueAsInt64;

                // Recipient precedence is the explicit emailTo first, then the account lookup when
                // AccountId is not zero. Otherwise EmailTo stays empty.
                if (!string.IsNullOrEmpty(emailTo))
                {
                    this.EmailTo.Add(emailTo);
                }
                else if (AccountId != 0)
                {
                    // The LEFT JOIN keeps the account row even when the contact does not match,
                    // and COALESCE prefers the contact's values. For example, with
                    // AccountContactId 0, both the email and the language come from the account.
                    OblaTec.BW2Browser.Tools.Table t = Portal.CurrentInstance.GetTable(string.Format("SELECT COALESCE(AccountContact_Email1, Account_Email1) AS Email\r\n" +
                        ", COALESCE(AccountContact_Language_Dimension_ID, Account_Language_Dimension_ID) AS Language_Dimension_ID\r\n" +
                        "FROM terpAccounts\r\n" +
                        "LEFT JOIN terpAccountsContacts ON AccountContact_Account_ID = Account_ID AND AccountContact_ID = {0}\r\n" +
                        "WHERE Account_ID = {1}", this.AccountContactId, this.AccountId));
                    // No row means the account id was not found. In that case EmailTo and
                    // LanguageId are left as they were.
                    if(t.RowCount > 0)
                    {
                        this.LanguageId = t.GetValueAsInt64(0, "Language_Dimension_ID");
                        this.EmailTo.Add(t.GetValueAsString(0, "Email"));
                    }
                }
            }
        }
        #endregion
    }
}
