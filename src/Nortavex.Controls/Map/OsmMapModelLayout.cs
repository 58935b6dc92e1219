/*
 * View settings: window icon, pin tooltip pattern, and padding passed to zoom-to-fit.
 */
using System.Drawing;

namespace Nortavex.Controls.Map
{
    public class OsmMapModelLayout : ModalViewModelLayout
    {
        public Icon ViewIcon { get; set; }

        public string ToolTipPattern { get; set; }

        public double ZoomToFitPaddingFactor { get; set; }
    }
}
