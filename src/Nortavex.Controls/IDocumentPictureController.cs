using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using System.Drawing;
using System.Net.Http;
using OblaTec.BW2Browser;

namespace Nortavex.Controls
{
	/// <summary>
	/// Provides methods to retrieve documents.
	/// </summary>
	public interface IDocumentPictureController
    {
		/// <summary>
		/// Selects the picture.
		/// </summary>
		/// <param name="interactive">The interactive.</param>
		/// <returns></returns>
        Image SelectPicture(IInteractive interactive);
    }
}
