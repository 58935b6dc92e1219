/*
 * Serializable record of a window's state and size, plus the name of a menu actions command
 * layout.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Nortavex.Controls.Explorer
{
    [Serializable]
    public class ExplorerSettings
    {
        public FormWindowState WindowState { get; set; }
        public Size WindowSize { get; set; }

        public string MenuActionsControlCommandLayoutName { get; set; }
    }
}
