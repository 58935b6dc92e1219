// Stand-in for DevExpress.XtraTreeList.Localization.TreeListStringId (no registry serves
// DevExpress): the ids the tree list's menu entries are tagged with.
namespace DevExpress.XtraTreeList.Localization
{
    public enum TreeListStringId
    {
        PopupMenuExpandItem,
        PopupMenuCollapseItem,
        PopupMenuFullExpandItem,
        PopupMenuFullCollapseItem,
    }
}
