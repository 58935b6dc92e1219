/*
 * Sets a service request's status from a status guid and outputs the resolved status id. When
 * CaseObject is passed, only the status property changes and saving is left to the caller. When it
 * is null, the case is opened for write by CaseId, then saved and closed here, either into a
 * supplied DBScript or through a script created and executed on the spot.
 */
using System.Activities;
using System.ComponentModel;
using System.Activities.Presentation.PropertyEditing;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Tools;
using Nortavex.Workflows.Controls;
using OblaTec.BusinessSuite.Cases;
using OblaTec.BW2Browser.Database;

namespace Nortavex.Workflows.Business.CustomerService
{
    /// <summary>
    /// Property editor that browses service request statuses.
    /// </summary>
    public class ServiceRequestStatusEditor : PrimeGuidExpressionPropertyEditor
    {
        #region Properties
        protected override string BrowseGuid
        {
            get { return Nortavex.Business.Constants.CustomerServices.Objects.ServiceRequestStatus.Guid; }
        }
        #endregion
    }

    public sealed class SetServiceRequestStatusGuid : CodeActivity
    {
        #region Properties

        public OutArgument<long> NewStatusId { get; set; }
        [RequiredArgument]
        [Editor(typeof(ServiceRequestStatusEditor), typeof(DialogPropertyValueEditor))]
        public InArgument<string> NewStatusGuid { get; set; }
        public InArgument<long> CaseId { get; set; }
        public InArgument<object> CaseObject { get; set; }
        /// <summary>
        /// Used only when this activity opened the case itself; ignored when CaseObject is passed.
        /// </summary>
        public InArgument<object> DBScript { get; set; }
        #endregion

        #region Methods
        protected override void Execute(CodeActivityContext context)
        {
            CaseBase serviceRequest = (CaseBase)CaseObject.Get(context);

            DBScript dbs = (DBScript)DBScript.Get(context);

            bool autoClose = serviceRequest == null;

            if (autoClose)
            {
                serviceRequest = (CaseBase)Portal.CurrentInstance.OpenItem(CaseId.Get(context), OblaTec.BW2Browser.BusinessObjects.BusinessItem.OpenStyle.OpenForWrite);
            }
            try
            {
                NewStatusId.Set(context, SetStatus(serviceRequest, NewStatusGuid.Get(context)));

                if (autoClose)
                {
                    // With a supplied script the save is only queued, and the caller must execute
                    // it.
                    if (dbs != null)
                    {
                        dbs.AutomaticCacheUpdate = false;
                        serviceRequest.SaveAndCloseToDBScript(dbs, false);
                    }
                    else
                    {
                        // Without a supplied script, one is created, committed and executed at
                        // once, then disposed by the using block.
                        using (dbs = Portal.CurrentInstance.CreateDBScript())
                        {
                            dbs.AutomaticCacheUpdate = false;
                            serviceRequest.SaveAndCloseToDBScript(dbs, false);
                            dbs.AddCommitAllTransactionsOnExecute();
                            dbs.Execute();
                        }
                        dbs = null;
                    }
                }
            }
            finally
            {
                // Closes a case opened here if saving did not already close it, for example when
                // the status guid lookup throws.
                if (autoClose)
                {
                    if (serviceRequest != null)
                    {
                        if (!serviceRequest.IsClosed)
                        {
                            serviceRequest.Close();
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Resolves the guid to an item id, writes it to Case_Status_Dimension_ID, and returns it
        /// narrowed to int.
        /// </summary>
        protected int SetStatus(BusinessItem serviceRequest, string statusGUID)
        {
            long statusId = Portal.CurrentInstance.GetItemIDbyGUID(statusGUID);
            serviceRequest.Properties["Case_Status_Dimension_ID"].Value = statusId;
            return (int)statusId;
        }
        #endregion
    }
}
