/*
 * Shows a read-only preview of a payment order: header text boxes bind to bsModel and the grid to
 * bsItems, and the overridden properties hand these, the layout and the grid view to the base
 * class. Init runs the base setup first, shows the cash discount column only for Creditor orders,
 * and puts icons on the three picture column headers. It then fills those columns from each row's
 * image name. A header button toggles the General group and its arrow.
 */
using System;
using System.Collections.Generic;

using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraSpellChecker;

using Nortavex.BW2Client.Extensions;

namespace Nortavex.Controls.Preview.PaymentOrder
{
    public partial class PaymentOrderControl : PaymentOrderControlBase
    {
        /// <summary>
        /// Maps each unbound picture column to the row property naming its image; other columns
        /// miss the lookup and keep no value.
        /// </summary>
        readonly IDictionary<DevExpress.XtraGrid.Columns.GridColumn, Func<PaymentOrderItemModel, string>> pictureNames;

        public PaymentOrderControl() : base()
        {
            InitializeComponent();

            // Must follow InitializeComponent, since the column fields are null until it runs.
            pictureNames = new Dictionary<DevExpress.XtraGrid.Columns.GridColumn, Func<PaymentOrderItemModel, string>>
            {
                { colType, (i) => i.TypePictureName },
                { colPriority, (i) => i.PriorityPictureName },
                { colFlag, (i) => i.FlagPictureName }
            };
        }

        public override void Init(PaymentOrderOptions options)
        {
            base.Init(options);

            colCashDiscount.Visible = options.Type == PaymentOrderTypeEnum.Creditor;

            colType.ImageOptions.Image = options.Images.GetImage("table_columnheader_objecttype");
            colPriority.ImageOptions.Image = options.Images.GetImage("table_columnheader_priority");
            colFlag.ImageOptions.Image = options.Images.GetImage("table_columnheader_flag");

            // The grid asks for every unbound cell here; the named image is converted to bytes for
            // riPictureEdit to draw.
            gvPayments.CustomUnboundColumnData += (s, e) =>
            {
                if (pictureNames.TryGetValue(e.Column, out Func<PaymentOrderItemModel, string> getter))
                {
                    var name = getter(e.Row as PaymentOrderItemModel);
                    e.Value = options.Images.GetImage(name).ConvertToBytes();
                }
            };

            // Sets the arrow to the group's current state: ˄ when expanded, ˅ when collapsed.
            sbGeneralExpanded.Text = lcgGeneral.Expanded ? "˄" : "˅";
        }

        protected override System.Windows.Forms.BindingSource ModelBindingSource { get => bsModel; }
        protected override System.Windows.Forms.BindingSource ItemsBindingSource { get => bsItems; }
        protected override DevExpress.XtraLayout.LayoutControl LayoutControl { get => layoutControl; }
        protected override DevExpress.XtraGrid.Views.Grid.GridView GridItems { get => gvPayments; }

        private void GeneralExpandedClick(object sender, EventArgs e)
        {
            lcgGeneral.Expanded = !lcgGeneral.Expanded;
            sbGeneralExpanded.Text = lcgGeneral.Expanded ? "˄" : "˅";
        }
    }
}
