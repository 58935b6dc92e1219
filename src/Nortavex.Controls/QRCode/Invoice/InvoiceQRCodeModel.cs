/*
 * Holds the data for a modal view: a collection of items and two caller-supplied callbacks that
 * each take one item and return a bool.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Controls.QRCode.Invoice
{
   public class InvoiceQRCodeModel : ModalViewModel<InvoiceQRCodeModelLayout, InvoiceQRCodeModelItem>
   {
      public ICollection<InvoiceQRCodeModelItem> Items { get; set; }

      public Func<InvoiceQRCodeModelItem, bool> BrowseAccountAction { get; set; }

      public Func<InvoiceQRCodeModelItem, bool> CreateAccountAction { get; set; }
   }
}
