/*
 * Keeps one workflow instance's row from tbw2WorkflowInstances as a column-name to value
 * dictionary. The row comes either from creating a new instance item or from an existing table
 * row. A snapshot of the initial values lets SaveInstanceData update only changed columns, then
 * insert any queued bookmarks. When an outer DBScript or rollback-on-error is given, statements
 * gather in a local transactional script. That script is executed directly, or appended to the
 * outer script when one exists. AddExtensions attaches the tracking participant to the workflow
 * application, and the state machine subclass adds a state tracker and its persistence provider.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Global;
using Microsoft.Activities.Extensions.Tracking;

using System;
using System.Activities;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Text;
using Nortavex.ObjectModel;

namespace Nortavex.Workflows
{
    class WorkflowInstanceData
    {
        /// <summary>
        /// A script supplied by the caller. When set, the local statements are appended to it
        /// rather than executed here.
        /// </summary>
        protected DBScript m_OuterDbs;
        /// <summary>
        /// Created with a begin-transaction in the init method when an outer script or rollback is
        /// requested. Otherwise it is created lazily by SaveInstanceData, and it is reset to null
        /// after direct execution or failure.
        /// </summary>
        protected DBScript m_LocalDbs;
        protected bool m_RollbackOnError;
        /// <summary>
        /// Holds the last-saved values. SaveInstanceData compares Data against it, so every key in
        /// Data must also exist here.
        /// </summary>
        protected Dictionary<string, object> m_InitialData;
        /// <summary>
        /// Its IsCloseLocked flag is cleared only after a save succeeds.
        /// </summary>
        protected ISynchronizableObject m_syncObj;


        public Dictionary<string, object> Data { get; set; }
        public WorkflowApplication WfApp { get; set; }
        public WFTrackingParticipant TrackingParticipiant { get; set; }

        public ItemUniqueId InstanceID { get; private set; }
        public List<BookmarkInfo> Bookmarks { get; set; }

        public Exception Exception { get; set; }
        public event EventHandler<OperationIsCompletedEventArgs> InstanceIsCompletedeventHandler;

        /// <summary>
        /// The current Exception, which may be null, is wrapped in the event arguments. The event
        /// is raised only if there are subscribers.
        /// </summary>
        public void OnInstanceComplete()
        {
            var args = new OperationIsCompletedEventArgs(Exception);

            if (InstanceIsCompletedeventHandler != null)
            {
                InstanceIsCompletedeventHandler(this, args);
            }
        }

        /// <summary>
        /// Both constructors call this first, because they fill Data and may need m_LocalDbs.
        /// </summary>
        private void WorkflowInstanceDataInit(DBScript dbs = null, ISynchronizableObject syncObj = null, bool rollbackOnError = false)
        {
            Data = new Dictionary<string, object>();
            Bookmarks = new List<BookmarkInfo>();

            m_RollbackOnError = rollbackOnError;

            m_OuterDbs = dbs;

            // Either an outer script or rollback-on-error switches saving to a local script opened
            // in a transaction.
            if (m_OuterDbs != null || m_RollbackOnError == true)
            {
                m_LocalDbs = Portal.CurrentInstance.CreateDBScript();
                m_LocalDbs.AddBeginTransaction();
                m_LocalDbs.AddCommitAllTransactionsOnExecute();
            }

            m_syncObj = syncObj;
        }

        /// <summary>
        /// The item is created from a fixed type identifier and given definition version, GUID,
        /// status 0, a non-client flag and the current user.
        /// </summary>
        public WorkflowInstanceData(WorkflowApplication wfApp, long definitionId, DBScript dbs = null, ISynchronizableObject syncObj = null, bool rollbackOnError = false)
        {
            WorkflowInstanceDataInit(dbs, syncObj, rollbackOnError);

            WfApp = wfApp;

            var objWorkflowInstance = Portal.CurrentInstance.CreateItem("c173e9b0-a31c-4778-b13c-87b0fc552e11");
            objWorkflowInstance.Properties["WorkflowInstance_WorkflowDefinitionVersion_ID"].Value = definitionId;
            objWorkflowInstance.Properties["WorkflowInstance_GUID"].Value = WfApp.Id.ToString();
            objWorkflowInstance.Properties["WorkflowInstance_Status"].Value = (byte)0;
            objWorkflowInstance.Properties["WorkflowInstance_IsClient"].Value = false;
            objWorkflowInstance.Properties["WorkflowInstance_User_ID"].Value = Portal.CurrentInstance.User.ID;

            if (m_LocalDbs != null)
            {  
                // In this path the item is only queued into the local script, so no row exists
                // yet. InstanceID therefore has id 0, and later saves locate the row by GUID. Lock
                // would throw for such an instance.
                InstanceID = new ItemUniqueId(0, objWorkflowInstance.BusinessObject.ID, objWorkflowInstance.GUID);
                objWorkflowInstance.SaveAndCloseToDBScript(m_LocalDbs);

                // Only the column names are used here, to give Data one null entry per column. The
                // five known fields are filled in afterwards.
                var dtInstance = Portal.CurrentInstance.GetTable("SELECT TOP 1 * FROM [dbo].[tbw2WorkflowInstances]");
                for (var i = 0; i < dtInstance.Columns.Count; i++)
                {
                    Data.Add(dtInstance.Columns.get_Column(i).Name, null);
                }

                Data["WorkflowInstance_WorkflowDefinitionVersion_ID"] = definitionId;
                Data["WorkflowInstance_GUID"] = WfApp.Id.ToString();
                Data["WorkflowInstance_Status"] = (byte)0;
                Data["WorkflowInstance_IsClient"] = false;
                Data["WorkflowInstance_User_ID"] = Portal.CurrentInstance.User.ID;

            }
            else
            {
                // The item is saved at once and the row is then re-read by GUID, which yields the
                // generated WorkflowInstance_ID and BOID used for InstanceID.
                objWorkflowInstance.SaveAndClose();
                var tWfInstance = Portal.CurrentInstance.GetTable("SELECT * FROM [dbo].[tbw2WorkflowInstances] WHERE WorkflowInstance_GUID = " + WfApp.Id.ToString().CDBStr());


                for (var i = 0; i < tWfInstance.Columns.Count; i++)
                {
                    Data.Add(tWfInstance.Columns.get_Column(i).Name, tWfInstance.GetValue(tWfInstance.Columns.get_Column(i).Name));
                }

                // This is set before the snapshot below, so an empty exception counts as unchanged
                // on the first save.
                Data["WorkflowInstance_Exception"] = "";

                InstanceID = new ItemUniqueId(Convert.ToInt64(Data["WorkflowInstance_ID"]), Convert.ToInt64(Data["WorkflowInstance_BOID"]), objWorkflowInstance.GUID);
            }

            m_InitialData = new Dictionary<string, object>(Data);
        }

        /// <summary>
        /// Returns null when no local script exists, for example after a direct execution.
        /// </summary>
        public DBScript GetDbs()
        {
            return m_LocalDbs;
        }

        /// <summary>
        /// Loads an existing instance from one row of a table that must contain the
        /// tbw2WorkflowInstances columns, including WorkflowInstance_ID and WorkflowInstance_BOID.
        /// WfApp is not set here and must be assigned before AddExtensions is called.
        /// </summary>
        public WorkflowInstanceData(OblaTec.BW2Browser.Tools.Table workflowInstanceTable, int rowIndex, DBScript dbs = null, ISynchronizableObject syncObj = null, bool rollbackOnError = false)
        {
            WorkflowInstanceDataInit(dbs, syncObj, rollbackOnError);

            for (var i = 0; i < workflowInstanceTable.Columns.Count; i++)
            {
                Data.Add(workflowInstanceTable.Columns.get_Column(i).Name, workflowInstanceTable.GetValue(rowIndex, workflowInstanceTable.Columns.get_Column(i).Name));
            }

            // The snapshot is taken before the exception is cleared. A stored exception message,
            // or a stored NULL, is therefore written back as empty on the next save.
            m_InitialData = new Dictionary<string, object>(Data);

            Data["WorkflowInstance_Exception"] = "";

            InstanceID = new ItemUniqueId(Convert.ToInt64(Data["WorkflowInstance_ID"]), Convert.ToInt64(Data["WorkflowInstance_BOID"]));
        }

        public virtual void AddExtensions()
        {
            TrackingParticipiant = new WFTrackingParticipant();
            WfApp.Extensions.Add(TrackingParticipiant);
        }

        /// <summary>
        /// Runs its own script immediately, outside any local transaction, setting status 0 and the
        /// current user. It then mirrors both values into Data.
        /// </summary>
        public void Lock()
        {
            if (InstanceID.Id != 0)
            {
                var sql = "UPDATE [dbo].[tbw2WorkflowInstances] SET WorkflowInstance_Status = @1, WorkflowInstance_User_ID = @2 " +
                       "WHERE WorkflowInstance_ID = " + InstanceID.Id;
                DBScript dbs = Portal.CurrentInstance.CreateDBScript();
                dbs.AddSQL(sql, (byte)0, Portal.CurrentInstance.User.ID);
                dbs.Execute();

                Data["WorkflowInstance_Status"] = (byte)0;
                Data["WorkflowInstance_User_ID"] = Portal.CurrentInstance.User.ID;
            }
            else
            {
                throw new BW2Exception("Trying to lock nonexistent workflow instance");
            }
        }

        static TraceSource ts = new TraceSource("Portal.Workflows");

        /// <summary>
        /// In the forced rollback path only a fixed UPDATE of exception, date, counter and status
        /// is built. In the normal path, changed columns and queued bookmarks are written. In both
        /// paths, the result is executed now or handed to the outer script.
        /// </summary>
        public void SaveInstanceData(bool forceSave = false)
        {
            try
            {
                var exception = (string)Data["WorkflowInstance_Exception"];

                // A 600-character message keeps its first 510 characters. The local variable still
                // holds the full text, but it is only used for the emptiness test.
                if (exception != null && exception.Length > 510)
                {
                    Data["WorkflowInstance_Exception"] = exception.Remove(510);
                }

                Data["WorkflowInstance_StatusDate"] = DateTime.Now;

                // A non-empty exception raises the counter, so 2 becomes 3. An empty one resets it
                // to 0, and a null stored count converts to 0, so the first error gives 1.
                var rbCount = Convert.ToInt32(Data["WorkflowInstance_RollBackCount"]);
                if (string.IsNullOrEmpty(exception) == false)
                {
                    Data["WorkflowInstance_RollBackCount"] = ++rbCount;
                }
                else
                {
                    Data["WorkflowInstance_RollBackCount"] = 0;
                }

                if (forceSave == true && m_RollbackOnError == true)
                {
                    // we have to close database script opened during rollback process here (otherwise the DB mutex will block us) 
                    if (m_LocalDbs != null)
                    {
                        m_LocalDbs.Dispose();
                    }

                    // This path writes only these four columns. It leaves m_InitialData and the
                    // queued bookmarks untouched.
                    var sb = new StringBuilder();
                    sb.Append("UPDATE [dbo].[tbw2WorkflowInstances] SET WorkflowInstance_Exception = ");
                    sb.Append(((string)Data["WorkflowInstance_Exception"]).CDBStr());
                    sb.Append(", WorkflowInstance_StatusDate = GETDATE()");
                    sb.Append(", WorkflowInstance_RollBackCount = ");
                    sb.Append(Data["WorkflowInstance_RollBackCount"]);
                    sb.Append(", WorkflowInstance_Status = ");
                    var wdvMaxRestartsAfterErr = Convert.ToInt32(Portal.CurrentInstance.GetSQLValue("SELECT WorkflowDefinitionVersion_MaxRestartsAfterError FROM tbw2WorkflowDefinitionsVersions WHERE WorkflowDefinitionVersion_ID = "+ Data["WorkflowInstance_WorkflowDefinitionVersion_ID"]));
                    // A limit of -1 means unlimited. Reaching the limit only traces an error, and
                    // status 1 is written in either case.
                    if (wdvMaxRestartsAfterErr != -1 &&  wdvMaxRestartsAfterErr <= rbCount)
                    {
                        ts.TraceEvent(TraceEventType.Error, 1101, "Workflow instance " + InstanceID + " couldn't restart " + rbCount + " time");
                    }

                    sb.Append((byte)1);

                    sb.Append(" WHERE WorkflowInstance_ID = ");
                    sb.Append(InstanceID.Id);

                    // A fresh script with no begin-transaction holds just this UPDATE. The
                    // statements queued before the dispose above are not carried over.
                    m_LocalDbs = Portal.CurrentInstance.CreateDBScript();
                    m_LocalDbs.AddSQL(sb.ToString());
                }
                else
                {
                    var dbs = Portal.CurrentInstance.CreateDBScript();

                    try
                    {
                        var parValues = new List<object>();
                        var iParNum = 0;

                        var sb = new StringBuilder();
                        sb.Append("UPDATE [dbo].[tbw2WorkflowInstances] SET ");

                        foreach (var keyVal in Data)
                        {
                            // A column is written when either value is non-null and they are not
                            // the same object. The reference test comes first, so separately boxed
                            // equal values also count as changed. A key present in Data but
                            // missing from the snapshot throws here.
                            if ((keyVal.Value != null || m_InitialData[keyVal.Key] != null) &&
                                (keyVal.Value != m_InitialData[keyVal.Key] || keyVal.Value.Equals(m_InitialData[keyVal.Key]) == false))
                            {
                                sb.Append(keyVal.Key);

                                if (keyVal.Value != null)
                                {
                                    iParNum++;
                                    sb.Append(" = @" + iParNum);
                                    parValues.Add(keyVal.Value);
                                }
                                else
                                {
                                    sb.Append(" = NULL");
                                }

                                sb.Append(", ");

                                // The snapshot takes the new value while the statement is being
                                // built, before anything is executed.
                                m_InitialData[keyVal.Key] = keyVal.Value;
                            }
                        }

                        // This strips the trailing ", ". StatusDate gets a new DateTime on every
                        // save, so normally at least one column precedes it.
                        sb.Remove(sb.Length - 2, 2);

                        // Parameters are numbered in order, so three changed columns use @1 to @3
                        // and the WHERE value becomes @4. GUID matching covers a new instance
                        // whose insert is still pending in the local script.
                        if (InstanceID.Id != 0)
                        {
                            sb.Append(" WHERE WorkflowInstance_ID = @" + (iParNum + 1));
                            parValues.Add(InstanceID.Id);
                        }
                        else
                        {
                            sb.Append(" WHERE WorkflowInstance_GUID = @" + (iParNum + 1));
                            parValues.Add(Data["WorkflowInstance_GUID"]);
                        }

                        dbs.AddSQL(sb.ToString(), parValues.ToArray());

                        // Each bookmark adds one INSERT with exactly six parameter entries. A null
                        // is added wherever the SQL uses a NULL literal, so @n still matches
                        // position n.
                        if (Bookmarks.Count > 0)
                        {
                            foreach(var bookmark in Bookmarks)
                            {
                                var parameters = new List<object>();
                                sb = new StringBuilder();
                                sb.Append("INSERT INTO [dbo].[tbw2WorkflowBookmarks] ([WorkflowBookmark_Name],[WorkflowBookmark_Value],[WorkflowBookmark_Info],[WorkflowBookmark_IsDelay],[WorkflowBookmark_WorkflowInstance_ID],[WorkflowBookmark_ActivationDate]) ");
                                sb.Append("VALUES(");
                                sb.Append(" @1"); parameters.Add(bookmark.Name);
                                sb.Append(",");
                                if (bookmark.Value != null)
                                {
                                    // Value is stored as the UTF-8 bytes of its ToString text.
                                    sb.Append(" @2"); parameters.Add(Encoding.UTF8.GetBytes(bookmark.Value.ToString ()));
                                }
                                else
                                {
                                    sb.Append(" NULL"); parameters.Add(null);
                                }
                                sb.Append(",");
                                if (bookmark.AdditionalInfo != null)
                                {
                                    sb.Append(" @3"); parameters.Add(bookmark.AdditionalInfo);
                                }
                                else
                                {
                                    sb.Append(" NULL"); parameters.Add(null);
                                }
                                sb.Append(",");
                                sb.Append(" @4"); parameters.Add(bookmark.IsDelay);
                                sb.Append(",");
                                if (InstanceID.Id != 0)
                                {
                                    sb.Append(" @5"); parameters.Add(InstanceID.Id);
                                }
                                else
                                {
                                    // When the id is unknown, it is taken from the row with this
                                    // GUID when the INSERT runs, which can be the row inserted
                                    // earlier in the same script.
                                    sb.Append(" (SELECT WorkflowInstance_ID FROM tbw2WorkflowInstances WHERE WorkflowInstance_GUID = @5)"); parameters.Add(Data["WorkflowInstance_GUID"]);
                                }
                                sb.Append(",");
                                if (bookmark.IsDelay)
                                {
                                    // A Value that does not match this format throws
                                    // FormatException. The catch below then disposes the partial
                                    // script and rethrows.
                                    var dbsFltr = DateTime.ParseExact(Convert.ToString(bookmark.Value), "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
                                    sb.Append(" @6"); parameters.Add(dbsFltr);
                                }
                                else
                                {
                                    sb.Append(" NULL"); parameters.Add(null);
                                }
                                sb.Append(")");

                                dbs.AddSQL(sb.ToString(), parameters.ToArray());
                            }
                        }
                    }
                    catch (Exception x)
                    {
                        // Discards the partly built statements so they never reach the local
                        // script.
                        if (dbs != null)
                        {
                            dbs.Dispose();
                        }
                        throw x;
                    }

                    // Without an outer script or rollback, the local script is created here, with
                    // no begin-transaction.
                    if (m_LocalDbs == null)
                    {
                        m_LocalDbs = Portal.CurrentInstance.CreateDBScript();
                    }

                    m_LocalDbs.AddScript(dbs);
                }

                if (m_LocalDbs != null)
                {
                    // With an outer script, m_LocalDbs stays set and runs only when the caller
                    // executes the outer script.
                    if (m_OuterDbs == null)
                    {
                        // no outer dbs - direct execution of local ones
                        m_LocalDbs.Execute();
                        m_LocalDbs.Dispose();
                        m_LocalDbs = null;
                    }
                    else
                    {
                        // workflow instance is a component of a larger same-transaction operation - add outer dbs to local operations
                        m_OuterDbs.AddScript(m_LocalDbs);
                    }
                }

                // Cleared only after the statements are executed or handed on.
                if (m_syncObj != null)
                {
                    m_syncObj.IsCloseLocked = false;
                }
            }

            catch (Exception x)
            {
                // On any failure the local script is dropped, together with anything queued in it,
                // including the constructor's pending insert.
                if (m_LocalDbs != null)
                {
                    m_LocalDbs.Dispose();
                    m_LocalDbs = null;
                }
                throw x;
            }
        }

        public virtual bool IsStateMachine()
        {
            return false;
        }

        /// <summary>
        /// Bookmarks are only queued here. They are inserted by the next non-forced
        /// SaveInstanceData.
        /// </summary>
        public void AddBookmark(string name, object addInfo = null, object value = null, bool isDelay = false)
        {
            Bookmarks.Add(new BookmarkInfo(name, addInfo, value, isDelay));
        }
    }

    /// <summary>
    /// Adds state machine tracking, stored as StateTracker, to the base instance data.
    /// IsStateMachine returns true to mark the instance as a state machine.
    /// </summary>
    class StateMachineWorkflowInstanceData : WorkflowInstanceData
    {
        public StateMachineStateTracker StateTracker { get; set; }
        public string AdditionalBookmarkInfo { get; set; }

        public StateMachineWorkflowInstanceData(WorkflowApplication wfApp, long definitionId, DBScript dbs = null, ISynchronizableObject syncObj = null, bool rollbackOnError = false)
            : base(wfApp, definitionId, dbs, syncObj, rollbackOnError)
        {
            AdditionalBookmarkInfo = null;
        }

        public StateMachineWorkflowInstanceData(OblaTec.BW2Browser.Tools.Table workflowInstanceTable, int rowIndex, DBScript dbs = null, ISynchronizableObject syncObj = null, bool rollbackOnError = false)
            : base(workflowInstanceTable, rowIndex, dbs, syncObj, rollbackOnError)
        {
            AdditionalBookmarkInfo = null;
        }

        public override bool IsStateMachine()
        {
            return true;
        }

        /// <summary>
        /// The base participant is added first. Then the state tracker attached to this application
        /// is added, followed by a persistence provider built on that same tracker.
        /// </summary>
        public override void AddExtensions()
        {
            base.AddExtensions();
            StateTracker = StateMachineStateTracker.Attach(WfApp);
            WfApp.Extensions.Add(StateTracker);
            WfApp.Extensions.Add(new StateTrackerPersistenceProvider(StateTracker));
        }
    }
}
