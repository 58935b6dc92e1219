using System.Drawing;
using OblaTec.BW2Browser;

namespace Nortavex.Controls
{
	/// <summary>
	/// Provides access to localizable texts and pictures.
	/// </summary>
	internal interface IResourceManager
	{
		/// <summary>
		/// Gets the localizable text.
		/// </summary>
		/// <param name="key">The text key.</param>
		/// <returns>The localized text.</returns>
		string GetLocalizableText(string key);

		/// <summary>
		/// Selects the document picture.
		/// </summary>
		/// <param name="interactive">The interactive.</param>
		/// <returns>The selected picture.</returns>
		Image SelectDocumentPicture(IInteractive interactive);

		/// <summary>
		/// Gets the picture.
		/// </summary>
		/// <param name="key">The picture key.</param>
		/// <param name="size">The picture size.</param>
		/// <returns>The picture.</returns>
		Image GetPicture(string key, Size size);
	}
}
