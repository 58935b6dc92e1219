// Stand-in for DevExpress.XtraEditors.Repository.RepositoryItemSearchLookUpEdit (no registry serves
// DevExpress): a lookup whose drop-down is a grid view (a table or tile view) searched by the
// text typed.
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraGrid.Views.Tile;

namespace DevExpress.XtraEditors.Repository
{
    public class RepositoryItemSearchLookUpEdit : RepositoryItemLookUpEdit
    {
        private GridLookUpViewType popupViewType = GridLookUpViewType.Default;
        private ColumnView popupView = new GridView();

        public GridLookUpViewType PopupViewType
        {
            get => popupViewType;
            set
            {
                popupViewType = value;
                popupView = value == GridLookUpViewType.TileView ? new TileView() : (ColumnView)new GridView();
            }
        }

        public ColumnView PopupView
        {
            get => popupView;
            set => popupView = value;
        }
    }
}

namespace DevExpress.XtraEditors.Repository
{
    public enum GridLookUpViewType
    {
        Default,
        TileView,
    }
}
