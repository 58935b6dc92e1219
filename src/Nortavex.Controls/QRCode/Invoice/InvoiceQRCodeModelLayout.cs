/*
 * Holds the display settings for the payment-slip QR code dialog as plain settable properties with
 * no logic of their own: a skin, a window icon, field captions and two button images.
 */
using OblaTec.BW2Browser.Skin;
using System.Drawing;

namespace Nortavex.Controls.QRCode.Invoice
{
   /// <summary>
   /// Captions, skin and images for the QR code view, set by the caller.
   /// </summary>
   public class InvoiceQRCodeModelLayout : ModalViewModelLayout
   {
      public ISkin Skin { get; set; }

      public Icon ViewIcon { get; set; }

      public string CreditorCaption { get; set; }

      public string AccountCaption { get; set; }

      public string IbanCaption { get; set; }

      public string ReferenceCaption { get; set; }

      public string AmountCaption { get; set; }

      public string CurrencyCaption { get; set; }

      public string MessageCaption { get; set; }

      public string InformationCaption { get; set; }

      /// <summary>
      /// Goes with the model's BrowseAccountAction, just as CreateAccountImage goes with
      /// CreateAccountAction.
      /// </summary>
      public Image BrowseAccountImage { get; set; }

      public Image CreateAccountImage { get; set; }
   }
}
