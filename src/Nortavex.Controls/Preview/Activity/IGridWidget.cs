/*
 * Grid widget with the same Init signature as IActivitiesWidget.
 */
using System.Drawing;

namespace Nortavex.Controls.Preview.Activity
{
    public interface IGridWidget : IViewControl<object>
    {
        void Init(Color backColor, IWidgetController controller);
    }
}
