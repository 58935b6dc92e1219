/*
 * Event argument named OnFilterMatching that keeps an IsFilterMatching flag and a Key string in
 * the base's keyed storage and converts them on each read.
 */
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls
{
    public abstract class OnFilterMatchingBase : ControlEventArg
    {
        public OnFilterMatchingBase() : base("OnFilterMatching") { }

        public bool IsFilterMatching
        {
            get { return System.Convert.ToBoolean(this["IsFilterMatching"]); }
            set { this["IsFilterMatching"] = value; }
        }

        public string Key
        {
            get { return System.Convert.ToString(this["Key"]); }
            set { this["Key"] = value; }
        }
    }
}
