/*
 * Defines the data for a payment order preview: a header model with a list of items, options
 * carrying an order type and an image cache, and a control that binds these types to a generic
 * layout-and-grid base. The model's total and count are computed from its items on each read.
 */
using OblaTec.BW2Browser;
using DevExpress.DashboardCommon;
using DevExpress.XtraLayout;
using System;
using System.Linq;
using System.Windows.Forms;

namespace Nortavex.Controls.Preview.PaymentOrder
{
    public class PaymentOrderControlBase :
        LayoutGridControlBase <PaymentOrderItemModel, PaymentOrderOptions, PaymentOrderModel>
    {
        /// <summary>
        /// Each of the four overrides in this control returns null, so it supplies no binding
        /// source, layout control or grid view of its own.
        /// </summary>
        protected override BindingSource ModelBindingSource => null;

        protected override BindingSource ItemsBindingSource => null;

        protected override DevExpress.XtraLayout.LayoutControl LayoutControl => null;

        protected override DevExpress.XtraGrid.Views.Grid.GridView GridItems => null;  
    }

    public class PaymentOrderOptions :
        LayoutGridOptions<PaymentOrderItemModel>
    {
        public PaymentOrderTypeEnum Type { get; set; }

        public ImageCache Images { get; set; }
    }

    public class PaymentOrderModel :
        LayoutGridModel<PaymentOrderItemModel>
    {
        public string Bank { get; set; }

        public string Caption { get; set; }

        public string Employee { get; set; }

        public string Status { get; set; }

        /// <summary>
        /// The total is summed from item amounts on every read rather than stored. Null Items gives
        /// zero; amounts 100.50 and 20 give 120.50.
        /// </summary>
        public decimal Total => Items?.Sum(i => i.Amount) ?? decimal.Zero;

        /// <summary>
        /// Null Items gives a count of zero.
        /// </summary>
        public int Count => Items?.Count ?? 0;
    }

    public class PaymentOrderItemModel
    {
        public string TypePictureName { get; set; }

        public string PriorityPictureName { get; set; }

        public string FlagPictureName { get; set; }

        public string Number { get; set; }

        public DateTime ReferenceDate { get; set; }

        public string Account { get; set; }

        public decimal Amount { get; set; }

        public decimal InvoiceTotal { get; set; }

        public decimal CashDiscount { get; set; }

        public string Currency { get; set; }

        public DateTime InstructionDate { get; set; }

        public DateTime PaymentDate { get; set; }

        /// <summary>
        /// This is the only nullable amount, so an item may carry no rate.
        /// </summary>
        public decimal? CurrencyRate { get; set; }

        public string Status { get; set; }

        public string Error { get; set; } 
    }   
}
