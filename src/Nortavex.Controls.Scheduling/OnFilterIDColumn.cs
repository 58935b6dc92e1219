/*
 * Two event arguments, named OnFilterIDColumn and OnFilterKeys, each carrying one string in the
 * base's keyed storage. OnFilterKeysBase isn't abstract, so it can be created directly.
 */
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls
{
    public abstract class OnFilterIDColumnBase : ControlEventArg
    {
        public OnFilterIDColumnBase() : base("OnFilterIDColumn") { }

        public string FilterIDColumn
        {
            get { return System.Convert.ToString(this["FilterIDColumn"]); }
            set { this["FilterIDColumn"] = value; }
        }
    }

    public class OnFilterKeysBase : ControlEventArg
    {
        public OnFilterKeysBase() : base("OnFilterKeys") { }

        public string FilterKeys
        {
            get { return System.Convert.ToString(this["FilterKeys"]); }
            set { this["FilterKeys"] = value; }
        }
    }
}
