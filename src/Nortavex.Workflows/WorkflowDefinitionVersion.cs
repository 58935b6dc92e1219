namespace Nortavex.Workflows
{
    using OblaTec.BW2Browser;
    using OblaTec.BW2Browser.BusinessObjects;
    using OblaTec.BW2Browser.Database;
    using OblaTec.BW2Browser.Forms;
    using OblaTec.BW2Browser.Tools;
    using Nortavex.Workflows.Controls.WorkflowActivity;

    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Linq;

    /// <summary>
    /// Definition version. Once published it becomes read-only, and publishing records its number
    /// on the parent definition.
    /// </summary>
    internal class WorkflowDefinitionVersion : BusinessItem
    {
        protected override void OnCreate()
        {
            // Only saved items (ID not 0) can be published, so a new item always stays editable.
            if ((base.ID != 0) && (Convert.ToBoolean(Properties["WorkflowDefinitionVersion_Published"].Value)))
            {
                base.ReadOnly = true;
            }

            ListItems li = new ListItems(true);
            li.Add((int)WorkflowConstants.WorkflowTypeEnum.Sequence, "WorkflowSequenceType");
            li.Add((int)WorkflowConstants.WorkflowTypeEnum.StateMachine, "WorkflowStateMachineType");
            Properties["WorkflowDefinitionVersion_WorkflowType"].ListItems = li;
            Properties["WorkflowDefinitionVersion_WorkflowType"].ListStrict = true;

            if (ID == 0)
            {
                Properties["WorkflowDefinitionVersion_WorkflowType"].Value = (int)WorkflowConstants.WorkflowTypeEnum.Sequence;
            }

        }

        protected override void OnSaveInternal(DBScript dbs, Hashtable propertyResolver)
        {
            base.OnSaveInternal(dbs, propertyResolver);

            // Updates the parent only when Published changes to true in this save, and it writes
            // into the same script so both rows are saved together.
            if (Properties["WorkflowDefinitionVersion_Published"].HasChanged && Convert.ToBoolean(Properties["WorkflowDefinitionVersion_Published"].Value))
            {
                long wdId = Convert.ToInt64(Properties["WorkflowDefinitionVersion_WorkflowDefinition_ID"].Value);
                BusinessItem wd = base.OpenItem(wdId, OpenStyle.OpenForWrite, null);
                wd.Properties["WorkflowDefinition_LastVersion"].ManagedValue = Properties["WorkflowDefinitionVersion_Version"].Value;
                wd.SaveAndCloseToDBScript(dbs, false);
            }
        }

        /// <summary>
        /// Publishing deletes every instance created from this version. Calling it again after
        /// publishing does nothing.
        /// </summary>
        public void Publish()
        {
            if (Convert.ToBoolean(Properties["WorkflowDefinitionVersion_Published"].Value))
            {
                return;
            }

            string s = @"SELECT WorkflowInstance_ID  " +
                        "FROM tbw2WorkflowInstances " +
                        "WHERE WorkflowInstance_WorkflowDefinitionVersion_ID = " + ID;

            Table t = Portal.CurrentInstance.GetTable(s);

            for (int i = 0; i < t.RowCount; i++)
            {
                Portal.CurrentInstance.OpenItem(Convert.ToInt64(t.GetValue(i, "WorkflowInstance_ID")), OpenStyle.OpenForWrite, null).Delete();
            }

            long idParentDefinition = Convert.ToInt64(Properties["WorkflowDefinitionVersion_WorkflowDefinition_ID"].Value);

            // A reserved parent definition with this ID is saved and unlocked first, so the save
            // below can write LastVersion to it.
            if ((Parent != null) && (Parent.ID == idParentDefinition) && (Parent.Reserved))
            {
                Parent.SaveAndUnlock();
            }

            Properties["WorkflowDefinitionVersion_Published"].Value = true;
            SaveAndClose();
        }

        protected override void OnControlEvent(Control sender, ControlEventArg e)
        {
            Control ctl;
            IEnumerable<Control> acts;

            base.OnControlEvent(sender, e);

            if (e.Name.Equals("OnAppear"))
            {
                // When the XAML editor appears, the activity control writes its value back first,
                // so the editor refreshes with it.
                if (sender.Name.Equals("WorkflowXAMLEditor"))
                {
#if WPF
                    // The activity control (WPF) is built only where WPF exists; see the project file.
                    acts = Properties["WorkflowDefinitionVersion_DefinitionXML"].GetControls().Where(item => item.Name.Equals("WorkflowActivityControl"));

                    if (acts.Count() > 0)
                    {
                        ctl = acts.First();
                        ((WorkflowActivityControl)ctl).UpdatePropertyValue();
                    }
#endif

                    sender.RefreshData();
                }
#if WPF
                else if (sender.Name.Equals("WorkflowActivityControl"))
                {
                    // When the activity control appears, it reloads from the current definition
                    // XML.
                    acts = Properties["WorkflowDefinitionVersion_DefinitionXML"].GetControls().Where(item => item.Name.Equals("WorkflowActivityControl"));

                    if (acts.Count() > 0)
                    {
                        ctl = acts.First();
                        ((WorkflowActivityControl)ctl).UpdateControl();
                    }

                }
#endif
            }
        }
    }
}
