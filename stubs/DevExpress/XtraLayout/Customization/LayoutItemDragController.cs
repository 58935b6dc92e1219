// Stand-in for DevExpress.XtraLayout.Customization.LayoutItemDragController (no registry serves
// DevExpress): where an item is to be moved: before or after a target item, side by side or one
// above the other.
using DevExpress.XtraLayout.Utils;

namespace DevExpress.XtraLayout.Customization
{
    public class LayoutItemDragController
    {
        public LayoutItemDragController(BaseLayoutItem dragItem, BaseLayoutItem target, InsertLocation insertLocation, LayoutType layoutType)
        {
            DragItem = dragItem;
            Target = target;
            InsertLocation = insertLocation;
            LayoutType = layoutType;
        }

        public BaseLayoutItem DragItem { get; }

        public BaseLayoutItem Target { get; }

        public InsertLocation InsertLocation { get; }

        public LayoutType LayoutType { get; }

        internal InsertType InsertType => LayoutType == LayoutType.Horizontal
            ? (InsertLocation == InsertLocation.After ? InsertType.Right : InsertType.Left)
            : (InsertLocation == InsertLocation.After ? InsertType.Bottom : InsertType.Top);
    }
}
