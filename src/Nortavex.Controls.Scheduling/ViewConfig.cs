/*
 * Groups the settings a view is set up with: skin, back color, business item, control container
 * and an async OnLoad callback that takes an IInteractive.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.BusinessObjects;
using OblaTec.BW2Browser.Forms;
using OblaTec.BW2Browser.Skin;
using System;
using System.Drawing;
using System.Threading.Tasks;

namespace Nortavex.Controls
{
    public class ViewConfig
    {
        public ISkin Skin { get; set; }
        public Color BackColor { get; set; }
        public Func<IInteractive, Task> OnLoad { get; set; }
        public BusinessItem BusinessItem { get; set; }
        public ControlContainer Container { get; set; }
    }
}
