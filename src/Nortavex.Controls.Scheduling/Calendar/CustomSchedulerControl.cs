/*
 * A scheduler control that marks itself as being in print preview when a preview is opened. When
 * the preview window is the extended preview form, it also gives that form's toolbar the image
 * list supplied at construction.
 */
using System.Drawing.Printing;
using DevExpress.XtraBars;
using DevExpress.XtraPrinting;
using DevExpress.XtraPrinting.Preview;
using DevExpress.XtraScheduler;
using OblaTec.BW2Browser;
using System.Windows.Forms;
using DevExpress.XtraScheduler.Printing.Native;

namespace Nortavex.Controls.Calendar
{
    public class CustomSchedulerControl : SchedulerControl, IPrimeContextMenuControl
    {
        /// <summary>
        /// Stays null when the parameterless constructor is used.
        /// </summary>
        private readonly ImageList _printPreviewImageList;

        #region Konstruktor
        
        public CustomSchedulerControl()
        {
            
        }
        public CustomSchedulerControl(SchedulerStorage storage, ImageList printPreviewImageList)
            : base(storage)
        {
            this._printPreviewImageList = printPreviewImageList;
        }
        #endregion

        #region Overridings
        
        protected override System.Windows.Forms.Form ShowPrintPreviewCore(SchedulerPrinter printer)
        {
            // The flag is set before the base call, so code that runs while the preview form is
            // being built already sees it as true.
            IsInPrintPreviewMode = true;
            System.Windows.Forms.Form printPreviewForm = base.ShowPrintPreviewCore(printer);
            PrintPreviewFormEx printPreviewFormEx = printPreviewForm as PrintPreviewFormEx;
            // Any other kind of preview form is returned unchanged, with its own toolbar images.
            if (printPreviewFormEx != null)
                ((BarManager)printPreviewFormEx.PrintBarManager).Images = _printPreviewImageList;
            return printPreviewForm;
        }
        
        #endregion

        #region Külső segítségevel beállított property-k
        
        public bool IsInPrintPreviewMode
        {
            get;
            set;
        }
        #endregion

    }
}
