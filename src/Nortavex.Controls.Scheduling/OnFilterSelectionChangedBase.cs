/*
 * Event argument named OnFilterSelectionChanged; it adds no values of its own.
 */
using OblaTec.BW2Browser.Forms;

namespace Nortavex.Controls
{
    public abstract class OnFilterSelectionChangedBase : ControlEventArg
    {
        public OnFilterSelectionChangedBase() : base("OnFilterSelectionChanged") { }
    }
}
