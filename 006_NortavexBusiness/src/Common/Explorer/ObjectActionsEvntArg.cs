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
            get { return (long)get_Argument("ItemId"); }
            set { set_Argument("ItemId", value); }
        }

        public Hashtable Items
        {
            get { return (Hashtable)get_Argument("Items"); }
            set { set_Argument("Items", value); }
        }

        public bool SuppessActions
        {
            // A missing or null argument reads as false. The argument key is spelled
            // "SuppressActions", which differs from the property name.
            get { return (bool?)get_Argument("SuppressActions") == true; }
            set { set_Argument("SuppressActions", value); }
        }
    }
}
