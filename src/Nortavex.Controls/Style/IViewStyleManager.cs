/*
 * Style manager for a view type that must derive from Component; Init takes a skin and back color,
 * and ApplyStyle styles one view.
 */
using System.ComponentModel;
using System.Drawing;
using OblaTec.BW2Browser.Skin;

namespace Nortavex.Controls.Style
{
    public interface IViewStyleManager<TView> where TView: Component
    {
        void Init(ISkin skin, Color backColor);

        void ApplyStyle(TView view);
    }
}
