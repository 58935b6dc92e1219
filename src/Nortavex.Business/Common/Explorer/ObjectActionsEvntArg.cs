/*
 * Control event argument named "GetObjectActions" whose typed properties read and write entries in
 * the base class's keyed storage.
 */
using OblaTec.BW2Browser.Forms;
using System.Collections;

namespace Nortavex.Business.Common.Explorer
{
    public class ObjectActionsEvntArg : ControlEventArg
    {
        public ObjectActionsEvntArg() : base("GetObjectActions", null)
        {
        }

        public long ItemId
        {
            get { return (long)this["ItemId"]; }
            set { this["ItemId"] = value; }
        }

        public Hashtable Items
        {
            get { return (Hashtable)this["Items"]; }
            set { this["Items"] = value; }
        }

        public bool SuppessActions
        {
            // A missing or null entry reads as false, because the nullable cast compares unequal
            // to true.
            get { return (bool?)this["SuppressActions"] == true; }
            set { this["SuppressActions"] = value; }
        }
    }
}
