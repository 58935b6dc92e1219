/*
 * Widget over an object model, initialized with a back color and a widget controller.
 */
using System.Drawing;

namespace Nortavex.Controls.Preview.Activity
{
    public interface IActivitiesWidget : IViewControl<object>
    {
        void Init(Color backColor, IWidgetController controller);
    }
}
