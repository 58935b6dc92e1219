using System;
using System.Drawing;

namespace Nortavex.Controls.CRM.Documents
{
	/// <summary>
	/// The document explorer view information.
	/// </summary>
	public class DocumentExplorerViewInfo
	{
        /// <summary>
        /// Raised by RefreshData. With no subscriber, RefreshData does nothing.
        /// </summary>
        internal event Action RefreshDataEvent;

		/// <summary>
		/// refresh data
		/// </summary>
        public void RefreshData()
		{
            RefreshDataEvent?.Invoke();
        }

        public OblaTec.BW2Browser.Controls.AnyWindowsFilterableControl hostControl { get; set; }

		/// <summary>
		/// The document explorer view controller.
		/// </summary>
        public IDocumentExplorerViewController documentExplorerViewController { get; set; }

        public string ControlName { get; set; }

        /// <summary>
        /// Used both as the bread line root glyph and as the root node image.
        /// </summary>
        public Image BreadRootImage { get; set; }

		/// <summary>
		/// Caption of 'Style' ribbon page
		/// </summary>
        public string StylesRibbonPageText { get; set; }

		/// <summary>
		/// Caption of 'Styles' ribbon group
		/// </summary>
        public string StylesRibbonGroupText { get; set; }

		/// <summary>
		/// Document explorer settings
		/// </summary>
        public DocumentExplorerUserSettingsInfo DocumentExplorerSettings { get; set; }
	}
}
