using DevExpress.XtraGrid.Views.Grid;
using DevExpress.XtraNavBar;

namespace Nortavex.Controls.Explorer
{
}
