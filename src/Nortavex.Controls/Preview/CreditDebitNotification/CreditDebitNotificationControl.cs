/*
 * A read-only preview of a credit/debit notification: it gives its base class the designer-built
 * model and item binding sources, layout control and positions grid, and lets a header button
 * collapse or expand the General field group.
 */
using DevExpress.XtraGrid.Views.Grid;
using System.Windows.Forms;

namespace Nortavex.Controls.Preview.CreditDebitNotification
{
	/// <summary>
	/// Class for design CreditDebitNotificationControl.
	/// </summary>
	public partial class CreditDebitNotificationControl : CreditDebitNotificationControlBase
	{
		/// <summary>
		/// Constructor for CreditDebitNotificationControl.
		/// </summary>
		public CreditDebitNotificationControl()
		{
			InitializeComponent();
		}
		public override void Init(LayoutGridOptions<CreditDebitNotificationItemModel> options)
		{
			base.Init(options);

			// The designer always starts the button with the down arrow, so after Init the glyph
			// is set from the group's actual state: up when expanded.
			sbGeneralExpanded.Text = lcgGeneral.Expanded ? "˄" : "˅";
		}
		protected override BindingSource ModelBindingSource
		{
			get { return bsModel; }
		}
		protected override BindingSource ItemsBindingSource
		{
			get { return bsItems; }
		}
		protected override DevExpress.XtraLayout.LayoutControl LayoutControl
		{
			get { return layoutControl; }
		}
		protected override GridView GridItems
		{
			get { return gvPositions; }
		}

		private void GeneralExpandedClick(object sender, System.EventArgs e)
		{
			// Handles the designer-wired button click: it flips the group and then refreshes the
			// glyph, so the button and the group stay in step.
			lcgGeneral.Expanded = !lcgGeneral.Expanded;
			sbGeneralExpanded.Text = lcgGeneral.Expanded ? "˄" : "˅";
		}
	}
}
