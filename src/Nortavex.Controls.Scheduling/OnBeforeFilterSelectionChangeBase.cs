/*
 * Event argument named OnBeforeFilterSelectionChange that keeps a Cancel flag and a
 * SimpleSQLFilter in the base's keyed storage, so a handler can set them and the code raising the
 * event can read them back.
 */
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls
{
    public abstract class OnBeforeFilterSelectionChangeBase : ControlEventArg
    {
        public OnBeforeFilterSelectionChangeBase() : base("OnBeforeFilterSelectionChange") { }

        public bool Cancel
        {
            get { return System.Convert.ToBoolean(this["Cancel"]); }
            set { this["Cancel"] = value; }
        }

        public SimpleSQLFilter Filter
        {
            get { return (SimpleSQLFilter)this["Filter"]; }
            set { this["Filter"] = value; }
        }
    }
}
