/*
 * Implements an external input action that, when triggered, writes a value into a workflow's
 * campaign bookmark and logs the trigger. The workflow instance id arrives in one of two ways:
 * from generation replacements through Initialize(BusinessItem, IDictionary), or from a URL token
 * through Initialize(string). GetUrlState builds that token from the same id. ExecuteAction relies
 * on the id set by one of the Initialize overloads, and the value it writes is the constructor's
 * initializeData.
 */
using System;
using System.Collections;
using System.Web;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Infos;
using OblaTec.BW2Browser.Tools;
using OblaTec.BusinessSuite;
using OblaTec.BusinessSuite.Cases;
using OblaTec.BusinessSuite.Accounts;
using Nortavex.ObjectModel;
using Nortavex.Workflows;

using Nortavex.Business;

namespace Nortavex.Business.Activities.Generation
{
    internal class SetCampaignWorkflowBookmark : IExternalInputActionCommand
    {
        /// <summary>
        /// Zero until an Initialize overload parses an id.
        /// </summary>
        private long m_WorkflowInstanceId;
        private readonly Portal portal;
        /// <summary>
        /// Bookmark value written by ExecuteAction, taken unchanged from the constructor.
        /// </summary>
        private string m_Value;
        
        public SetCampaignWorkflowBookmark(Portal portal, string initializeData)
        {
            this.portal = portal;
            m_Value = initializeData;
        }

        #region IExternalInputActionCommand Members

        public void ExecuteAction(long actionId)
        {
            // The bookmark value is set before the statistics insert runs. ReadCampaignBookmark
            // waits on the same bookmark name.
            WorkflowCreator.CurrentInstance.SetBookmarkValueForInstance(m_WorkflowInstanceId, Nortavex.Workflows.Business.BookmarkNames.CampaignBookmarkName, m_Value);

            using (DBScript dbs = portal.CreateTransactionalDBScript())
            {
                // Inserts one statistics row per campaign target linked to the workflow instance,
                // stamped with the database time and actionId. A workflow linked to no targets
                // inserts nothing.
                string sql = $@"INSERT INTO terpCampaignExternalInputStatistics
                                SELECT Project_ID, CampaignTarget_ID, GETDATE(), {actionId}
                                FROM terpProjects JOIN terpCampaignTargets ON Project_ID = CampaignTarget_Project_ID
	                                INNER JOIN tbw2WorkflowInstancesItems ON CampaignTarget_ID = WorkflowInstanceItem_Item_ID
	                            WHERE WorkflowInstanceItem_WorkflowInstance_ID = {m_WorkflowInstanceId}";
                dbs.AddSQLIgnoreException(sql);
                dbs.Execute();
            }
        }

        public string GetRedirectUrl(string redirectUrl)
        {
            return redirectUrl;
        }

        /// <summary>
        /// Encodes the id as its decimal ASCII text in URL-token form; for example, 42 becomes the
        /// bytes of "42" and then a token. Initialize(string) reverses this.
        /// </summary>
        public string GetUrlState()
        {
            return HttpServerUtility.UrlTokenEncode(System.Text.Encoding.ASCII.GetBytes(m_WorkflowInstanceId.ToString()));
        }

        public void Initialize(string urlState)
        {
            urlState = System.Text.Encoding.ASCII.GetString(HttpServerUtility.UrlTokenDecode(urlState));
            // Text that is not a whole number in long range throws, and the message includes the
            // decoded text.
            if (long.TryParse(urlState, out m_WorkflowInstanceId) == false)
            {
                throw new ArgumentException(string.Format("External input action command for setting bookmark cannot be initialize with token {0} for workflow instance id", urlState));
            }
        }

        /// <summary>
        /// Throws ArgumentException in three cases: replacements is null, the
        /// Activity_WorkflowInstance_ID key is missing, or the value is null or its ToString does
        /// not parse as long. A boxed 42L parses; "abc" does not.
        /// </summary>
        public void Initialize(BusinessItem biItem, IDictionary replacements = null)
        {
            if (replacements != null)
            {
                if (replacements.Contains("Activity_WorkflowInstance_ID"))
                {
                    object workflowInstanceId = replacements["Activity_WorkflowInstance_ID"];
                    if (workflowInstanceId == null || !long.TryParse(workflowInstanceId.ToString(), out m_WorkflowInstanceId))
                    {
                        throw new ArgumentException(string.Format("This type of external input action requires a workflow instance id to set the bookmark and can be used only in activites generated in a workflow. Workflow instance id [{0}] cannot be parsed to long", workflowInstanceId));
                    }
                }
                else
                {
                    throw new ArgumentException("This type of external input action requires a workflow instance id to set the bookmark and can be used only in activites generated in a workflow. Replacements do not contain Activity_WorkflowInstance_ID.");
                }
            }
            else
            {
                throw new ArgumentException("This type of external input action requires a workflow instance id to set the bookmark and can be used only in activites generated in a workflow. Replacements parameter is null.");
            }
        }

        #endregion
    }
}
