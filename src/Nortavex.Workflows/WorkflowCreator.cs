/*
 * Creates, reloads, resumes and shuts down Windows Workflow Foundation instances for the portal,
 * keeping each loaded one in an in-memory dictionary keyed by its workflow instance id. New
 * instances are built from XAML definition rows, registered, wired to lifecycle handlers by
 * ConfigureWorkflowApplication and then run. Persisted instances are reloaded from the shared
 * instance store and resumed at a bookmark chosen through the RequestBookmark event. The lifecycle
 * handlers write status, last activity and exception text into each instance's Data fields, and
 * entries leave the dictionary through RemoveInstance when a workflow unloads or aborts. Logoff
 * unloads every loaded instance and blocks until the dictionary is empty.
 */
using System;
using System.Diagnostics;
using System.Activities;
using System.Activities.Statements;
using Microsoft.VisualBasic.Activities;
using Nortavex.Diagnostics.Extensions;

using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Global;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.ObjectModel;

using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Collections.ObjectModel;
using OblaTec.BW2Browser.Tools;
using System.IO;
using System.Runtime.DurableInstancing;
using System.Xml.Linq;
using System.Threading;
using System.ServiceModel;
using System.Activities.XamlIntegration;
using System.Xaml;
using System.Text;

namespace Nortavex.Workflows
{


    /// <summary>
    /// Process-wide coordinator reached through CurrentInstance; every public member that takes an
    /// instance GUID expects that instance to be registered in WorkflowInstances, and throws
    /// BW2Exception or KeyNotFoundException otherwise.
    /// </summary>
    public class WorkflowCreator
    {
        /// <summary>
        /// Loaded instances keyed by WorkflowApplication id, which is the same GUID stored in
        /// WorkflowInstance_GUID. Additions and removals lock the dictionary itself; an entry must
        /// exist before ConfigureWorkflowApplication runs, because its handlers look the instance
        /// up by id.
        /// </summary>
        private Dictionary<Guid, WorkflowInstanceData> WorkflowInstances { get; set; }
        /// <summary>
        /// Non-null only while UnloadAllInstances is waiting; RemoveInstance sets it once the last
        /// entry is gone.
        /// </summary>
        private AutoResetEvent unloadAllEvent;
        /// <summary>
        /// One store shared by every WorkflowApplication this class creates or reloads, so
        /// persisted instances can be found again by GUID through WorkflowApplication.GetInstance.
        /// </summary>
        private XmlWorkflowInstanceStore storeInstance;
        private Portal m_portal;
        private static WorkflowCreator instance;
        private static TraceSource ts = new TraceSource("Portal.Workflows");
        private static Object syncRoot = new Object();

        public event EventHandler<RequestBoormarkEventArgs> RequestBookmark;

        /// <summary>
        /// Lazily creates the single instance with double-checked locking on syncRoot; the first
        /// access also subscribes to the portal's Logoff event through the constructor.
        /// </summary>
        public static WorkflowCreator CurrentInstance
        {
            get
            {
                if (instance == null)
                {
                    lock (syncRoot)
                    {
                        if (instance == null)
                            instance = new WorkflowCreator();
                    }
                }

                return instance;
            }
        }

        /// <summary>
        /// Requires Portal.CurrentInstance to exist already. The default instance owner is
        /// registered on the store before any instance is created or loaded, so the store can take
        /// ownership of the instances it persists.
        /// </summary>
        private WorkflowCreator()
        {
            m_portal = Portal.CurrentInstance;
            storeInstance = new XmlWorkflowInstanceStore(this);
            WorkflowApplication.CreateDefaultInstanceOwner(storeInstance, null, WorkflowIdentityFilter.Any); // Create an owner
            unloadAllEvent = null;
            WorkflowInstances = new Dictionary<Guid, WorkflowInstanceData>();
            // From here on, a portal logoff unloads every loaded workflow before it completes.
            m_portal.Application.Logoff += new OblaTec.BW2Browser.Application.LogoffEventHandler(UnloadAllInstances);
        }

        /// <summary>
        /// Starts an Unload on a snapshot of the keys, because the Unloaded handler removes entries
        /// from the dictionary while this loop runs. The wait returns only after RemoveInstance has
        /// emptied the dictionary and signalled the event; with no loaded instances it returns at
        /// once.
        /// </summary>
        private void UnloadAllInstances() // called by Portal when user is closed or user is forced to logoff
        {
            if (WorkflowInstances.Count > 0)
            {
                unloadAllEvent = new AutoResetEvent(false);
                foreach (Guid instanceId in new List<Guid>(WorkflowInstances.Keys))
                {
                    WorkflowInstances[instanceId].WfApp.Unload();
                    
                }
                unloadAllEvent.WaitOne();
                unloadAllEvent = null;
            }
        }

        /// <summary>
        /// Returns the instance row whose GUID matches; throws BW2Exception when no row matches, so
        /// callers can read row 0 without checking.
        /// </summary>
        private Table GetWorkflowInstanceFromDB(Guid workflowInstanceGUID)
        {
            string sqlString = "SELECT * FROM [dbo].[tbw2WorkflowInstances] WHERE [WorkflowInstance_GUID] = " + workflowInstanceGUID.ToString().CDBStr();
            Table table = Portal.CurrentInstance.GetTable(sqlString);
            if (table.RowCount == 0)
                throw new BW2Exception("Workflow Instance Not Found");

            return table;
        }

        // Queries the database for a WorkflowDefinitionVersion by version id
        private Table GetWorkflowDefinitionFromDBByVersion(long workflowDefinitionVersionId)
        {
            // Single version row by its id; an unknown id throws instead of returning an empty
            // table.
            string sqlString = "SELECT * FROM [dbo].[tbw2WorkflowDefinitionsVersions] WHERE [WorkflowDefinitionVersion_ID] = " + workflowDefinitionVersionId.CDBStr();
            Table table = Portal.CurrentInstance.GetTable(sqlString);
            if (table.RowCount == 0)
                throw new BW2Exception("Workflow Definition Version Not Found");

            return table;
        }

        // Queries the database for the latest (or latest fo the user) version for a WorkflowDefinition
        private Table GetWorkflowDefinitionFromDB(long workflowDefinitionId)
        {
            // Administrators and solution developers receive the highest version number; other
            // users receive the version recorded as WorkflowDefinition_LastVersion. For example,
            // with versions 1, 2 and 3 and LastVersion 2, a developer gets version 3 and a normal
            // user gets version 2.
            String pattern = "";

            if (Portal.CurrentInstance.User.IsPortalAdministrator || Portal.CurrentInstance.User.IsSolutionDeveloper)
                pattern = @"AND WorkflowDefinitionVersion_Version = (SELECT MAX(WorkflowDefinitionVersion_Version) FROM tbw2WorkflowDefinitionsVersions WHERE WorkflowDefinitionVersion_WorkflowDefinition_ID = " + workflowDefinitionId.CDBStr() + " )";
            else
                pattern = "AND WorkflowDefinitionVersion_Version = WorkflowDefinition_LastVersion";
            // The version filter is appended to the JOIN's ON clause, so it restricts which
            // version rows join to the definition row.
            String sqlString = "SELECT tbw2WorkflowDefinitionsVersions.* FROM tbw2WorkflowDefinitions INNER JOIN tbw2WorkflowDefinitionsVersions ON WorkflowDefinitionVersion_WorkflowDefinition_ID = WorkflowDefinition_ID " + pattern + " WHERE WorkflowDefinition_ID = " + workflowDefinitionId.CDBStr();
            Table table = Portal.CurrentInstance.GetTable(sqlString);
            if (table.RowCount == 0)
                throw new BW2Exception("Workflow Definition Version Not Found");

            return table;
        }

        /// <summary>
        /// Encodes the XAML string as UTF-8 and loads it as an activity tree. CompileExpressions
        /// makes expressions in the definition compile during loading, so a definition with a bad
        /// expression fails here rather than while it runs. CreateWorkflowInstance casts the result
        /// to DynamicActivity, so definitions it loads must have a root that produces one.
        /// </summary>
        public Activity GetActivityFromXml(string xaml)
        {
            var xmlutf8 = new MemoryStream(Encoding.UTF8.GetBytes(xaml));

            var settings = new XamlXmlReaderSettings();
            var reader = new XamlXmlReader(xmlutf8, settings);

            ActivityXamlServicesSettings xamlServicesSettings = new ActivityXamlServicesSettings();
            xamlServicesSettings.CompileExpressions = true;

            return ActivityXamlServices.Load(reader, xamlServicesSettings);
        }


        /// <summary>
        /// For a state machine that has just become idle, records which target states each
        /// controller bookmark can lead to. Controller bookmarks are those whose AdditionalInfo is
        /// the string "0". Each transition condition written as a VisualBasicValue&lt;bool&gt; is
        /// expected to hold a target-state GUID as its first quoted literal. The result replaces
        /// each controller's AdditionalInfo with a byte blob, which SetBookmarkValue reads back
        /// from WorkflowBookmark_Info.
        /// </summary>
        private void GetPossibleStateTransactions(Guid workflowInstanceId)
        {
            var workflowInstance = (StateMachineWorkflowInstanceData)WorkflowInstances[workflowInstanceId];
            // A state machine that has not yet entered a state has no transitions to inspect.
            if (workflowInstance.StateTracker.CurrentState == null) //Because workflow didn't run yet
                return;
            // Once a controller's AdditionalInfo has been replaced by bytes it no longer matches
            // this filter, so a later call leaves it unchanged.
            List<BookmarkInfo> stateBookmarkList = workflowInstance.Bookmarks.FindAll(x => x.AdditionalInfo is string && ((string)x.AdditionalInfo).Equals(0.ToString()));

            if (stateBookmarkList.Count == 0)//nothing to check
                return;

            Dictionary<BookmarkInfo, List<string>> stateTransitions = new Dictionary<BookmarkInfo, List<string>>();
            foreach (Transition transition in workflowInstance.StateTracker.Transitions)
            {
                // Transitions whose condition is not a VisualBasicValue<bool>, including those
                // with no condition at all, contribute no target state.
                if (transition.Condition is VisualBasicValue<bool>)
                {
                    VisualBasicValue<bool> transitionCondition = (VisualBasicValue<bool>)transition.Condition;
                    // With exactly one controller, every qualifying transition is attributed to
                    // it. With several, a transition goes to the controller whose Name equals the
                    // trigger's DisplayName, and a transition whose trigger matches none is
                    // skipped.
                    BookmarkInfo stateController = stateBookmarkList[0];
                    if(stateBookmarkList.Count>1) //find stateController by its name
                            stateController = stateBookmarkList.Find(x => x.Name == transition.Trigger.DisplayName);
                    if (stateController != null)
                    {
                        if (!stateTransitions.ContainsKey(stateController))
                            stateTransitions.Add(stateController, new List<string>());
                        //find a guid of next state in the condition
                        int startStateGuidIndex = transitionCondition.ExpressionText.IndexOf('"');
                        if (startStateGuidIndex != -1)
                        {
                            // Takes the 36 characters after the first double quote, which is the
                            // length of a hyphenated GUID string. For example, if the quote is at
                            // index 10, characters 11 through 46 are taken. Text that does not
                            // parse as a GUID is ignored.
                            string guidString = transitionCondition.ExpressionText.Substring(startStateGuidIndex + 1, 36);
                            Guid stateGuid;
                            if (Guid.TryParse(guidString, out stateGuid))
                            {
                                stateTransitions[stateController].Add(guidString);
                            }
                        }
                    }
                }
            }
            // Blob layout: the original AdditionalInfo text followed by each target GUID, all as
            // length-prefixed UTF-8 strings from BinaryWriter. A controller without transitions
            // still gets a blob holding only its original text.
            foreach (BookmarkInfo controller in stateBookmarkList)
            {
                using (MemoryStream stream = new MemoryStream())
                    using (BinaryWriter writer = new BinaryWriter(stream, Encoding.UTF8))
                    {
                        writer.Write(controller.AdditionalInfo.ToString());
                        if (stateTransitions.ContainsKey(controller))
                            foreach (String stateGuid in stateTransitions[controller])
                                writer.Write(stateGuid);

                        // The writer is flushed before the stream is rewound so that every
                        // buffered string is included in the copied bytes.
                        writer.Flush();
                        stream.Seek(0, SeekOrigin.Begin);
                        byte[] bytes = new byte[stream.Length];

                        stream.Read(bytes, 0, Convert.ToInt32(stream.Length));

                        controller.AdditionalInfo = bytes;
                    }
            }
        }

        // Add workflow application configurations.
        private void ConfigureWorkflowApplication(Guid workflowInstanceGuid)
        {
            // The instance data must be registered first, because every handler below resolves it
            // through WorkflowInstances by instance id.
            if (!WorkflowInstances.ContainsKey(workflowInstanceGuid))
                throw new ArgumentException("workflowInstances should contain the workflowInstanceGuid");
            
            WorkflowApplication wfApp = WorkflowInstances[workflowInstanceGuid].WfApp;
            
            // Configure the persistence.
            wfApp.InstanceStore = storeInstance;

            // When the main workflow becomes idle, we update the workflow instance in the database and unload that workflow instance.
            // PersistableIdleAction.Persist will result in having the main workflow being persisted but not unloaded. So it will take the main workflow about 50ms to become idle again.
            wfApp.PersistableIdle = ((WorkflowApplicationIdleEventArgs e) =>
            {
                // Records the last activity reported by the tracking participant and, for state
                // machines, encodes the reachable target states into the controller bookmarks,
                // before the status is set to Idle.
                WorkflowInstanceData workflowInstance = WorkflowInstances[e.InstanceId];
                SetInstanceFieldValue(e.InstanceId, "WorkflowInstance_LastActivityId", workflowInstance.TrackingParticipiant.currentActivityId);
                if (workflowInstance.IsStateMachine())
                    GetPossibleStateTransactions(e.InstanceId);
                SetInstanceFieldValue(e.InstanceId, "WorkflowInstance_Status", (byte)WorkflowStatus.Idle);
                
                // Unload makes the runtime persist the instance into storeInstance and then raise
                // Unloaded, which drops it from memory through RemoveInstance.
                return PersistableIdleAction.Unload;
            });

            // When the workflow instance is unloaded, we remove that workflow instance from the loaded instances.
            wfApp.Unloaded = ((WorkflowApplicationEventArgs e) =>
            {
                // This is the path through which entries leave the dictionary after an idle
                // unload, including those started by UnloadAllInstances.
                RemoveInstance(e.InstanceId);
            });

            // Handle exceptions encountered by workflow instances.
            wfApp.OnUnhandledException = ((WorkflowApplicationUnhandledExceptionEventArgs eventArgs) =>
            {
                // Logs the exception and stores its text on the instance before the portal sees
                // it.
                ts.Error1(eventArgs.UnhandledException, "Unhandled exception while executing workflow");

                SetInstanceException(eventArgs.InstanceId, eventArgs.UnhandledException);

                // The Portal Application catches the exception
                m_portal.Application.StartItem.ExecuteAsInteractive<IInteractive>(i => { throw eventArgs.UnhandledException; }, this);

                // Abort makes the runtime raise the Aborted handler below, which marks the
                // instance Failed and removes it.
                return UnhandledExceptionAction.Abort;
            });


            // Maps the completion state onto WorkflowStatus: Faulted becomes Failed and also
            // stores and rethrows the termination exception on the portal's start item; Canceled
            // becomes Cancelled; anything else becomes Finished.
            wfApp.Completed = ((WorkflowApplicationCompletedEventArgs e) =>
            {
                if (e.CompletionState == ActivityInstanceState.Faulted)
                {
                    SetInstanceFieldValue(e.InstanceId, "WorkflowInstance_Status", (byte)WorkflowStatus.Failed);
                    SetInstanceException(e.InstanceId, e.TerminationException);
                    ts.TraceEvent(TraceEventType.Warning, 1000, e.TerminationException.GetType().FullName + "(" + e.TerminationException.Message + ")");

                    // The Portal Application catches the exception
                    m_portal.Application.StartItem.ExecuteAsInteractive<IInteractive>(i => { throw e.TerminationException; }, this);
                }
                else if (e.CompletionState == ActivityInstanceState.Canceled)
                {
                    SetInstanceFieldValue(e.InstanceId, "WorkflowInstance_Status", (byte)WorkflowStatus.Cancelled);
                    ts.TraceEvent(TraceEventType.Verbose, 0, "Workflow instance " + e.InstanceId + " is canceled");
                }
                else
                {
                    SetInstanceFieldValue(e.InstanceId, "WorkflowInstance_Status", (byte)WorkflowStatus.Finished);
                    ts.TraceEvent(TraceEventType.Verbose, 0, "Workflow instance " + e.InstanceId + " is finished");
                }

            });

            // Marks the instance Failed, stores the reason, saves the instance data with the true
            // flag and removes the instance from memory, which also raises its completion
            // handlers.
            wfApp.Aborted = ((WorkflowApplicationAbortedEventArgs e) =>
            {
                SetInstanceFieldValue(e.InstanceId, "WorkflowInstance_Status", (byte)WorkflowStatus.Failed);
                SetInstanceException(e.InstanceId, e.Reason);
                WorkflowInstances[e.InstanceId].SaveInstanceData(true);
                ts.TraceEvent(TraceEventType.Warning, 1000, e.Reason.GetType().FullName + "(" + e.Reason.Message + ")");
                RemoveInstance(e.InstanceId);
            });

            // Extensions are added last, after the store and the handlers, and before the caller
            // runs or loads the application.
            WorkflowInstances[workflowInstanceGuid].AddExtensions();
        }

        /// <summary>
        /// Returns true only when every argument declared by the activity has a key in inputs;
        /// extra inputs are ignored, and an activity with no declared arguments always passes. For
        /// example, declared {A, B} with inputs {A} gives false.
        /// </summary>
        private bool CheckAllArgs(KeyedCollection<string, DynamicActivityProperty> properties, Dictionary<string, object> inputs)
        {
            bool result = true;
            foreach (DynamicActivityProperty property in properties)
            {
                if (!inputs.ContainsKey(property.Name))
                    result = false;
            }
            return result;
        }

        // Called from UI thread/Interactive Thread
        public ItemUniqueId CreateWorkflowInstance(Int64 workflowDefinitionId, Dictionary<string, object> inputs, BusinessItem caller = null,
            EventHandler<OperationIsCompletedEventArgs> instanceIsCompletedeventHandler = null, DBScript dbs = null, ISynchronizableObject syncObj = null, Boolean canCancel = true)
        {
            // Chooses the definition version for the current user, then creates the instance from
            // that version's row.
            Table workflowVersionTable = GetWorkflowDefinitionFromDB(workflowDefinitionId);
            return CreateWorkflowInstance(workflowVersionTable, inputs, caller, instanceIsCompletedeventHandler, dbs, syncObj, canCancel);
        }

        // Called from UI thread/Interactive Thread
        public ItemUniqueId CreateWorkflowInstance(Table wd, Dictionary<string, object> inputs, BusinessItem caller = null,
            EventHandler<OperationIsCompletedEventArgs> instanceIsCompletedeventHandler = null, DBScript dbs = null, ISynchronizableObject syncObj = null, Boolean canCancel = true)
        {
            // Create Activity with the definition that was passed in.
            var xaml = wd.GetValue(0, "WorkflowDefinitionVersion_DefinitionXML").ToString();

            var rollBackOnError = (Boolean)wd.GetValue(0, "WorkflowDefinitionVersion_RollBackOnError"); // throws exception if  getValue is DBNull

            // The DynamicActivity cast exposes the declared arguments that CheckAllArgs compares
            // against inputs.
            DynamicActivity activity = (DynamicActivity)GetActivityFromXml(xaml);

            Dictionary<string, object> values = null;
            // When some arguments are missing, a WorkflowArguments item is created from the
            // caller, or from the portal's start item if there is no caller, to produce the full
            // argument set. A null result from GetArguments leads to the ArgumentNullException at
            // the end of this method.
            if (!CheckAllArgs(activity.Properties,inputs))
            {
                if (caller == null)
                    caller = m_portal.Application.StartItem;
                WorkflowArguments arguments = (WorkflowArguments)caller.CreateItem("e78042fe-4f6b-4c3c-8059-0f7b8e02785d", false);
                arguments.Properties["Runtime_WorkflowArgument_CanCancel"].Value = canCancel;
                values = arguments.GetArguments(activity.Properties, inputs);
            }
            else
                values = inputs;
            
            if (values != null)
            {
               // Locks the synchronizable object against closing while the instance starts; on
               // success it stays locked and is handed to the instance data, and every failure
               // path clears it again.
               if (syncObj != null)
                  syncObj.IsCloseLocked = true;

               WorkflowInstanceData workflowInstance;
               try
               {             
                  long workflowDefinitionVersionId = Convert.ToInt64(wd.GetValue(0, "WorkflowDefinitionVersion_ID"));
                  WorkflowApplication wfApp = new WorkflowApplication(activity, values);
                  
                  // WorkflowType 1 selects state-machine instance data, which enables the
                  // transition bookkeeping in the PersistableIdle handler.
                  if ((int)wd.GetValue(0, "WorkflowDefinitionVersion_WorkflowType") == 1)
                     workflowInstance = new StateMachineWorkflowInstanceData(wfApp, workflowDefinitionVersionId, dbs, syncObj, rollBackOnError);
                  else
                     workflowInstance = new WorkflowInstanceData(wfApp, workflowDefinitionVersionId, dbs, syncObj, rollBackOnError);
                  workflowInstance.InstanceIsCompletedeventHandler += instanceIsCompletedeventHandler; // Attach instance complete eventHandler

                  // The entry is registered before ConfigureWorkflowApplication, which requires
                  // the key, and before Run, after which the handlers may fire on workflow
                  // threads.
                  lock (WorkflowInstances)
                     WorkflowInstances.Add(wfApp.Id, workflowInstance);
                  ConfigureWorkflowApplication(wfApp.Id);
                  wfApp.Run();
               }
               catch
               {
                  if (syncObj != null)
                     syncObj.IsCloseLocked = false;
                  throw;
               }

               // Returns the portal item id of the new instance data; Run schedules execution and
               // does not wait for the workflow to finish.
               return workflowInstance.InstanceID;
            }
            
            if(syncObj!=null)
                syncObj.IsCloseLocked = false;
            throw new ArgumentNullException("Input data was not filled out");
        }

        /// <summary>
        /// An instance is runnable when all of these hold: it is a client workflow or the
        /// application is not interactive; it is not already loaded; and it is either Idle, or
        /// Running with a status date older than the registry delay. For example, with a delay of
        /// 30 seconds, a Running instance whose status date is 10:00:00 becomes runnable only after
        /// 10:00:30.
        /// </summary>
        public Boolean IsInstanceRunnable(Table workflowInstanceTable, int rowIndex)
        {
            WorkflowStatus status = (WorkflowStatus)Convert.ToByte(workflowInstanceTable.GetValue(rowIndex, "WorkflowInstance_Status"));
            long userId = Convert.ToInt64(workflowInstanceTable.GetValue(rowIndex, "WorkflowInstance_User_ID"));
            Boolean isClientWorkflow = Convert.ToBoolean(workflowInstanceTable.GetValue(rowIndex, "WorkflowInstance_IsClient"));
            Guid workflowInstanceGuid = Guid.Parse((string)workflowInstanceTable.GetValue(rowIndex, "WorkflowInstance_GUID"));
            DateTime activationDate = (DateTime)workflowInstanceTable.GetValue(rowIndex, "WorkflowInstance_StatusDate");
            // The delay in seconds is read from the portal registry on every call.
            int delayTime = Convert.ToInt32(m_portal.get_RegistryEntry(Globals.RegKey_WorkflowIntanceRejectDelayTime));
            if ((isClientWorkflow || (!isClientWorkflow && !m_portal.Application.Interactive)) && !WorkflowInstances.ContainsKey(workflowInstanceGuid) &&
                (status == WorkflowStatus.Idle || (status == WorkflowStatus.Running && activationDate.AddSeconds(delayTime) < DateTime.Now)))
                return true;
            return false;
        }

        /// <summary>
        /// Rebuilds a persisted instance from its database row and the definition version it was
        /// started with, registers it, configures it and loads its persisted state from
        /// storeInstance. It does not resume the workflow; LaunchWorkflowInstance does that.
        /// </summary>
        private void LoadWorkflowApplication(Table workflowInstanceTable, int rowIndex, EventHandler<OperationIsCompletedEventArgs> instanceIsCompletedHandler = null, DBScript dbs = null, ISynchronizableObject syncObj = null)
        {
            Guid workflowInstanceGuid = Guid.Parse((string)workflowInstanceTable.GetValue(rowIndex, "WorkflowInstance_GUID"));
            
            // Create Activity with the definition that was passed in.
            Int64 workflowVersionId = (int)workflowInstanceTable.GetValue(rowIndex, "WorkflowInstance_WorkflowDefinitionVersion_ID");
            Table workflowVersionTable = GetWorkflowDefinitionFromDBByVersion(workflowVersionId);
            var xaml = (string)workflowVersionTable.GetValue(0, "WorkflowDefinitionVersion_DefinitionXML");
            Activity activity = GetActivityFromXml(xaml);

            var rollBackOnError = (Boolean)workflowVersionTable.GetValue(0, "WorkflowDefinitionVersion_RollBackOnError");

            if (syncObj != null)
                syncObj.IsCloseLocked = true;

            WorkflowInstanceData workflowInstance;
            if ((int)workflowVersionTable.GetValue(0, "WorkflowDefinitionVersion_WorkflowType") == 1)
                workflowInstance = new StateMachineWorkflowInstanceData(workflowInstanceTable, rowIndex, dbs, syncObj, rollBackOnError);
            else
                workflowInstance = new WorkflowInstanceData(workflowInstanceTable, rowIndex, dbs, syncObj, rollBackOnError);
            workflowInstance.InstanceIsCompletedeventHandler += instanceIsCompletedHandler;
            // Registered before Load so that handlers fired during or after loading can find the
            // instance.
            lock (WorkflowInstances)
                WorkflowInstances.Add(workflowInstanceGuid, workflowInstance);

            // Reads the persisted instance from the shared store, and its DefinitionIdentity is
            // used to build a WorkflowApplication for the same definition.
            WorkflowApplicationInstance wfInstanceLoaded = WorkflowApplication.GetInstance(workflowInstanceGuid, storeInstance);
            WorkflowApplication wfApp = new WorkflowApplication(activity, wfInstanceLoaded.DefinitionIdentity); //uses the same instance id as the loaded one
            workflowInstance.WfApp = wfApp;
            ConfigureWorkflowApplication(wfInstanceLoaded.InstanceId);
            wfApp.Load(wfInstanceLoaded);
        }

        /// <summary>
        /// When the argument dictionary holds more than one entry, the whole dictionary is passed
        /// as the bookmark's resume value. Otherwise only the value under bookmarkName is passed,
        /// so a single-entry dictionary must be keyed by that name. For example, {"Approve": true}
        /// resumes bookmark "Approve" with true.
        /// </summary>
        private void LaunchWorkflowInstance(Guid instanceGuid, Dictionary<string, object> bookmarkValue, string bookmarkName)
        {
            WorkflowInstances[instanceGuid].Lock();
            WorkflowApplication wfApp = WorkflowInstances[instanceGuid].WfApp;

            if (bookmarkValue.Count > 1)
            {
                ts.TraceEvent(TraceEventType.Verbose, 0, String.Format("Start workflow instance (guid: {0}) with bookmark {1} with value {2}.", instanceGuid, bookmarkName, bookmarkValue));
 
                wfApp.ResumeBookmark(bookmarkName, bookmarkValue);
            }
            else 
            {
                ts.TraceEvent(TraceEventType.Verbose, 0, String.Format("Start workflow instance (guid: {0}) with bookmark {1} with value {2}.", instanceGuid, bookmarkName, bookmarkValue[bookmarkName]));
                wfApp.ResumeBookmark(bookmarkName, bookmarkValue[bookmarkName]);
            }
        }
        
        /// <summary>
        /// Builds a one-entry argument dictionary from the row's WorkflowBookmark_Name and
        /// WorkflowBookmark_Value columns and resumes that bookmark name.
        /// </summary>
        public Boolean LoadWorkflowInstanceBookmark(Table workflowInstanceTable, int rowIndex, Boolean needBookmark = true)
        {
            Dictionary<string, object> arg = new Dictionary<string, object>();
            arg.Add(workflowInstanceTable.GetValue(rowIndex, "WorkflowBookmark_Name").ToString(), workflowInstanceTable.GetValue(rowIndex, "WorkflowBookmark_Value"));
            return LoadWorkflowInstanceBookmark(workflowInstanceTable, rowIndex, arg, null, workflowInstanceTable.GetValue(rowIndex, "WorkflowBookmark_Name").ToString(), needBookmark);
        }

        //NEW: load workflow instance bookmark, sets bookmark values and loads arguments to workflow
        public Boolean LoadWorkflowInstanceBookmark(Table workflowInstanceTable, int rowIndex, Dictionary<string, object> arguments, EventHandler<OperationIsCompletedEventArgs> instanceIsCompletedHandler = null, string bookmarkName = "", Boolean needBookmark = true, BusinessItem caller = null, DBScript dbs = null, ISynchronizableObject syncObj = null)
        {
            Boolean bookmarkGenerated = false;
            if (needBookmark)
            {
                BookmarkInfo bookmarkInfo = SetBookmarkValue(Convert.ToInt64(workflowInstanceTable.GetValue(rowIndex, "WorkflowInstance_ID")));
                if (bookmarkInfo == null)
                    return false;
                bookmarkGenerated = true;
                // The selected bookmark's value is added to the arguments and its name becomes the
                // bookmark that is resumed.
                arguments.Add(bookmarkInfo.Name, bookmarkInfo.Value);
                bookmarkName = bookmarkInfo.Name;
            }
            if (bookmarkGenerated || !needBookmark)
            {
                //If it is a client workflow load the workflow instance if it is not already loaded
                if (IsInstanceRunnable(workflowInstanceTable, rowIndex))
                {
                    try
                    {
                        // The instance must be loaded and registered before
                        // LaunchWorkflowInstance, which reads it from WorkflowInstances.
                        LoadWorkflowApplication(workflowInstanceTable, rowIndex, instanceIsCompletedHandler, dbs, syncObj);
                        Guid workflowInstanceGuid = Guid.Parse((string)workflowInstanceTable.GetValue(rowIndex, "WorkflowInstance_GUID"));
                        LaunchWorkflowInstance(workflowInstanceGuid, arguments, bookmarkName);
                    }
                    catch (Exception e)
                    {
                        if (syncObj != null)
                            syncObj.IsCloseLocked = false;
                        throw e;
                    }
                    return true;
                }
            }
            if (syncObj != null)
                syncObj.IsCloseLocked = false;
            return false;
        }

        //NEW: Sets bookmark value for further submit
        private BookmarkInfo SetBookmarkValue(long workflowInstanceId)
        {
            String sqlSring = "SELECT * FROM tbw2WorkflowBookmarks WHERE WorkflowBookmark_IsDelay = 0 AND WorkflowBookmark_WorkflowInstance_ID = " + workflowInstanceId;
            Table bookmarkTable = m_portal.GetTable(sqlSring);
            if (bookmarkTable.RowCount > 0)
            {
                List<BookmarkInfo> infoList = new List<BookmarkInfo>();
                for (int i = 0; i < bookmarkTable.RowCount; i++)
                {
                    List<string> stateTransitionList = null;
                    byte[] additionalInfo = (byte[])bookmarkTable.GetValue(i, "WorkflowBookmark_Info");
                    if (additionalInfo != null)
                    {
                        // Reverses the layout written by GetPossibleStateTransactions: the first
                        // length-prefixed string is skipped and every remaining string is read as
                        // a target-state GUID until the end of the stream. A null blob leaves the
                        // transition list null instead of empty.
                        using (MemoryStream stream = new MemoryStream(additionalInfo))
                            using(BinaryReader reader = new BinaryReader(stream))
                            {
                                reader.ReadString(); // type
                                stateTransitionList = new List<string>();
                                while(stream.Position!=stream.Length)
                                    stateTransitionList.Add(reader.ReadString());
                            }
                    }
                    infoList.Add(new BookmarkInfo(Convert.ToString(bookmarkTable.GetValue(i, "WorkflowBookmark_Name")), stateTransitionList, null, false));
                }
                RequestBoormarkEventArgs eventArgs = new RequestBoormarkEventArgs(workflowInstanceId, infoList);
                OnRequestBookmark(eventArgs);
                if (!eventArgs.Cancel)
                    return eventArgs.SelectedBookmark;
            }
            return null;
        }

        /// <summary>
        /// The handler is copied to a local before the null check so that a subscriber removed
        /// between the check and the call cannot cause a null invocation.
        /// </summary>
        protected virtual void OnRequestBookmark(RequestBoormarkEventArgs e)
        {
            EventHandler<RequestBoormarkEventArgs> handler = RequestBookmark;
            if (handler != null)
            {
                handler(this, e);
            }
        }

        //NEW: updates bookmark value for further submit
        public void SetBookmarkValueForInstance(long instanceId, string bookmarkName, object bookmarkValue)
        {
            String sqlSring = "UPDATE tbw2WorkflowBookmarks SET WorkflowBookmark_Value = @1, WorkflowBookmark_ActivationDate = GETDATE() WHERE WorkflowBookmark_WorkflowInstance_ID = " +
                instanceId + " AND WorkflowBookmark_Name = " + bookmarkName.CDBStr();
            using (DBScript dbs = m_portal.CreateDBScript())
            {
                List<object> list = new List<object>();
                list.Add(System.Text.Encoding.UTF8.GetBytes(bookmarkValue.ToString()));
                dbs.AddSQL(sqlSring, list.ToArray());
                dbs.Execute();
            }

        }

        /// <summary>
        /// Registers the bookmark on the loaded instance's data and then snapshots the activity's
        /// data context into WorkflowInstance_DataSerialized. An unknown instance throws before
        /// anything is saved.
        /// </summary>
        public void CreateBookmark(ActivityContext context, string bookmarkName, Object additionalInfo = null, Object value = null, bool isDelay = false) 
        {
            if (WorkflowInstances.ContainsKey(context.WorkflowInstanceId))
                WorkflowInstances[context.WorkflowInstanceId].AddBookmark(bookmarkName, additionalInfo, value, isDelay);
            else
                throw new BW2Exception("Trying to address non-existent WorkflowInstanceData");

            SaveContext(context);
        }

        /// <summary>
        /// The instance's numeric id is resolved from its GUID inside the statement. With a
        /// caller's script the delete is only queued and runs when that script executes; otherwise
        /// it runs at once in its own committed transaction.
        /// </summary>
        public void ClearAllBookmarks(ActivityContext context, DBScript dbs = null)
        {
            string sqlString = "DELETE FROM tbw2WorkflowBookmarks WHERE WorkflowBookmark_WorkflowInstance_ID = " +
                "(SELECT WorkflowInstance_ID FROM tbw2WorkflowInstances WHERE WorkflowInstance_GUID = " + context.WorkflowInstanceId.ToString().CDBStr() + ")";
            if (dbs != null) // Transaction!
                dbs.AddSQL(sqlString);
            else // Only this operation!
                using (DBScript scriptDb = m_portal.CreateDBScript())
                {
                    scriptDb.AddBeginTransaction();
                    scriptDb.AddCommitAllTransactionsOnExecute(); // Safe
                    scriptDb.AddSQL(sqlString);
                    scriptDb.Execute();
                }
        }
        /// <summary>
        /// Same two paths as ClearAllBookmarks, limited to one bookmark name.
        /// </summary>
        public void RemoveBookmark(ActivityContext context, string bookmarkName, DBScript dbs = null)
        {
            string sqlString = "DELETE FROM tbw2WorkflowBookmarks WHERE WorkflowBookmark_Name = " + bookmarkName.CDBStr() + " AND " +
                " WorkflowBookmark_WorkflowInstance_ID = " +
                "(SELECT WorkflowInstance_ID FROM tbw2WorkflowInstances WHERE WorkflowInstance_GUID = " + context.WorkflowInstanceId.ToString().CDBStr() + ")";
            if (dbs != null) // Transaction!
                dbs.AddSQL(sqlString);
            else // Only this operation!
                using (DBScript scriptDb = m_portal.CreateDBScript())
                {
                    scriptDb.AddBeginTransaction();
                    scriptDb.AddCommitAllTransactionsOnExecute(); // Safe
                    scriptDb.AddSQL(sqlString);
                    scriptDb.Execute();
                }
        }

        public DBScript GetDbsForInstance(ActivityContext context)
        {
            // Returns whatever script the instance data holds, so activities can add SQL to that
            // instance's script; an unloaded instance throws KeyNotFoundException.
            return WorkflowInstances[context.WorkflowInstanceId].GetDbs();
        }

        /// <summary>
        /// Changes only the in-memory Data dictionary, keyed by instance column names; nothing
        /// reaches the database until the instance data is saved.
        /// </summary>
        public void SetInstanceFieldValue(Guid workflowInstanceGuid, string key, object value)
        {
            if (WorkflowInstances.ContainsKey(workflowInstanceGuid))
                WorkflowInstances[workflowInstanceGuid].Data[key] = value;
            else
                throw new BW2Exception("Trying to address non-existent WorkflowInstanceData");
        }

        /// <summary>
        /// Keeps the exception object and also stores its text as "TypeFullName(Message)", for
        /// example "System.InvalidOperationException(Bad state)", in WorkflowInstance_Exception.
        /// </summary>
        public void SetInstanceException(Guid workflowInstanceGuid, Exception exception)
        {
            if (WorkflowInstances.ContainsKey(workflowInstanceGuid))
            {
                WorkflowInstances[workflowInstanceGuid].Exception = exception;
                WorkflowInstances[workflowInstanceGuid].Data["WorkflowInstance_Exception"] = exception.GetType().FullName + "(" + exception.Message + ")";
            }
            else
                throw new BW2Exception("Trying to address non-existent WorkflowInstanceData");
        }

        /// <summary>
        /// A missing key yields null, but an instance that is not loaded throws.
        /// </summary>
        public object GetInstanceFieldValue(Guid workflowInstanceGuid, string key)
        {
            if (WorkflowInstances.ContainsKey(workflowInstanceGuid))
            {
                if (WorkflowInstances[workflowInstanceGuid].Data.ContainsKey(key))
                    return WorkflowInstances[workflowInstanceGuid].Data[key];
                else
                    return null;
            }
            throw new BW2Exception("Trying to address non-existent WorkflowInstanceData");
        }

        public ItemUniqueId  GetInstanceID(Guid workflowInstanceGuid)
        {
            if (WorkflowInstances.ContainsKey(workflowInstanceGuid))
               return WorkflowInstances[workflowInstanceGuid].InstanceID;
            throw new BW2Exception("Trying to address non-existent WorkflowInstanceData");
        }

        public void SaveInstanceChanges(Guid workflowInstanceGuid)
        {
            // Saves with the false flag, while the Aborted handler saves with true.
            if (WorkflowInstances.ContainsKey(workflowInstanceGuid))
                WorkflowInstances[workflowInstanceGuid].SaveInstanceData(false);
            else
                throw new BW2Exception("Trying to address non-existent WorkflowInstanceData");
        }

        /// <summary>
        /// An instance that is not in memory is first loaded from its row, but only when its stored
        /// status is Idle or Running; in any other status, or when loading registers nothing, the
        /// call does nothing. The loaded instance gets no completion handler, script or
        /// synchronizable object.
        /// </summary>
        public void TerminateWorkflowInstance(Guid workflowInstanceId)
        {
            //If it is necessary to cancel an instance and it is not in memory - load it from db first
            if (!this.WorkflowInstances.ContainsKey(workflowInstanceId))
            {
                Table instanceData = GetWorkflowInstanceFromDB(workflowInstanceId);
                if (Convert.ToByte(instanceData.GetValue(0, "WorkflowInstance_Status")) == (byte)WorkflowStatus.Idle || Convert.ToByte(instanceData.GetValue(0, "WorkflowInstance_Status")) == (byte)WorkflowStatus.Running)
                {
                    LoadWorkflowApplication(instanceData, 0);
                }
            }

            //Terminate workflow instance with exception
            //The status of the workflow instance will be as `failed`
            if (this.WorkflowInstances.ContainsKey(workflowInstanceId))
            {
                WorkflowInstances[workflowInstanceId].WfApp.Terminate(new Exception("Terminated by user"));
            }

        }

        /// <summary>
        /// Raises the instance's completion handlers while its entry is still in the dictionary,
        /// then removes it. If an unload-all is waiting and this was the last entry, the waiting
        /// logoff is released.
        /// </summary>
        private void RemoveInstance(Guid instanceGuid)
        {
            //We should call all close events
            WorkflowInstances[instanceGuid].OnInstanceComplete();

            lock (WorkflowInstances)
            {
                WorkflowInstances.Remove(instanceGuid);

                if (WorkflowInstances.Count == 0 && unloadAllEvent != null)
                    unloadAllEvent.Set();
            }
        }

        /// <summary>
        /// Writes every data-context property as a name/value pair of length-prefixed UTF-8
        /// strings; a null value is written as the text "null". Properties declared as Object are
        /// cleared after they are recorded. The bytes become the instance's
        /// WorkflowInstance_DataSerialized field.
        /// </summary>
        private void SaveContext(ActivityContext context)
        {
            MemoryStream stream = new MemoryStream();
            BinaryWriter writer = new BinaryWriter(stream, System.Text.Encoding.UTF8);
            foreach (System.ComponentModel.PropertyDescriptor descriptor in context.DataContext.GetProperties())
            {
                string name = descriptor.Name;
                string value = "null";
                if (descriptor.GetValue(context.DataContext) != null)
                    value = descriptor.GetValue(context.DataContext).ToString();

                if (descriptor.PropertyType == typeof(Object))
                    descriptor.SetValue(context.DataContext, null);
                writer.Write(name);
                writer.Write(value);
            }

            // The writer is flushed before the stream is rewound so that every buffered pair is
            // copied into the byte array.
            writer.Flush();

            stream.Seek(0, System.IO.SeekOrigin.Begin);
            byte[] bytes = new byte[stream.Length];

            stream.Read(bytes, 0, Convert.ToInt32(stream.Length));

            SetInstanceFieldValue(context.WorkflowInstanceId, "WorkflowInstance_DataSerialized", bytes);
        }

    }
}
