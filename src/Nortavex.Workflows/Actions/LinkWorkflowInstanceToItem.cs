/*
 * Creates a link record of a fixed item type GUID that ties the current workflow instance to a
 * business item or an object ID. The record is saved into a DBScript when one is available, either
 * from the in/out argument or from WorkflowCreator; otherwise it is saved directly. The finally
 * block closes it if it is still open.
 */
using System.Activities;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Database;
using Nortavex.ObjectModel;
using System;
using Nortavex.Workflows;

namespace Nortavex.Workflows.Actions
{
    public sealed class LinkWorkflowInstanceToItem : CodeActivity
    {
        public InArgument<long> ObjectId
        {
            get;
            set;
        }

        public InArgument<object> BusinessItem
        {
            get;
            set;
        }

        public InOutArgument<object> DBScript
        {
            get;
            set;
        }

        protected override void Execute(CodeActivityContext context)
        {
            // A missing script is fetched for the running instance and written back to the in/out
            // argument, so later activities bound to that argument get the same script.
            DBScript dbs = (DBScript)context.GetValue(this.DBScript);
            if (dbs == null)
            {
                dbs = WorkflowCreator.CurrentInstance.GetDbsForInstance(context);
                if (dbs != null)
                {
                    DBScript.Set(context, dbs);
                }
            }
            
            long objId = context.GetValue(this.ObjectId);
            BusinessItem item = (BusinessItem)context.GetValue(this.BusinessItem);

            Guid gid = context.WorkflowInstanceId;
            ItemUniqueId instId = WorkflowCreator.CurrentInstance.GetInstanceID(gid);


            BusinessItem link = null;

            try
            {
                link = Portal.CurrentInstance.CreateItem("337d160f-aeaf-4126-b735-0c887f31f18d", false);
                // An Id of 0 makes the link reference the instance through a ResolveID built from
                // its unique id instead of a numeric ID.
                if (instId.Id != 0)
                {
                    link.Properties["WorkflowInstanceItem_WorkflowInstance_ID"].Value = instId.Id;
                }
                else
                {
                    link.Properties["WorkflowInstanceItem_WorkflowInstance_ID"].Value = new ResolveID(instId, true);
                }
                // A supplied item wins over ObjectId; with neither, the item link property stays
                // unset.
                if (item != null)
                {
                    link.Properties["WorkflowInstanceItem_Item_ID"].Value = new ResolveID(item.UniqueId, true);
                }
                else if(objId != 0)
                {
                    link.Properties["WorkflowInstanceItem_Item_ID"].Value = objId;
                }
                if (dbs != null)
                {
                    link.SaveAndCloseToDBScript(dbs, false);
                }
                else
                {
                    link.SaveAndClose();
                }
            }
            finally
            {
                // Closes the link when the save threw before closing it, or when the save path
                // left it open.
                if (link != null && !link.IsClosed)
                {
                    link.Close();
                }
            }
        }
    }
}
