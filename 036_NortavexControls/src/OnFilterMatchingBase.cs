using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls
{
    /// <summary>
    /// Handlers set IsFilterMatching to report whether the row with Key passes the filter.
    /// </summary>
    public abstract class OnFilterMatchingBase : ControlEventArg
    {
        public OnFilterMatchingBase() : base("OnFilterMatching") { }

        public bool IsFilterMatching
        {
            get { return System.Convert.ToBoolean(get_Argument("IsFilterMatching")); }
            set { set_Argument("IsFilterMatching", value); }
        }

        public string Key
        {
            get { return System.Convert.ToString(get_Argument("Key")); }
            set { set_Argument("Key", value); }
        }
    }
}
