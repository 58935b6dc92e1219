using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls
{
    /// <summary>
    /// Cancel is stored as a named argument and read back through Convert.ToBoolean.
    /// </summary>
    public abstract class OnBeforeFilterSelectionChangeBase : ControlEventArg
    {
        public OnBeforeFilterSelectionChangeBase() : base("OnBeforeFilterSelectionChange") { }

        public bool Cancel
        {
            get { return System.Convert.ToBoolean(get_Argument("Cancel")); }
            set { set_Argument("Cancel", value); }
        }

        public SimpleSQLFilter Filter
        {
            // A direct cast, so a stored value of another type throws InvalidCastException.
            get { return (SimpleSQLFilter)get_Argument("Filter"); }
            set { set_Argument("Filter", value); }
        }
    }
}
