// Stand-in for DevExpress.XtraBars.ItemClickEventHandler (no registry serves DevExpress).
namespace DevExpress.XtraBars
{
    public delegate void ItemClickEventHandler(object sender, ItemClickEventArgs e);
}
