using System.Drawing;
using OblaTec.BW2Browser.Tools;

namespace Nortavex.Controls
{
	/// <summary>
	/// Provides methods to work with document in portal.
	/// </summary>
	/// <remarks>Implemented in HTMLViewer control.</remarks>
	public interface IHTMLViewerWrapper
	{
		/// <summary>
		/// Copy selected text.
		/// </summary>
		/// <param name="copyAll">if set to <c>true</c> select and copy all text.</param>
		void CopyCommand(bool copyAll);

		/// <summary>
		/// Print document the specified printer.
		/// </summary>
		void PrintCommand();

		/// <summary>
		/// Shows the context menu.
		/// </summary>
		/// <param name="pos">The position.</param>
		void ShowContextMenu(Point pos);

		/// <summary>
		/// Clears the context menu.
		/// </summary>
		void ClearContextMenu();

		/// <summary>
		/// Adds the context menu item.
		/// </summary>
		/// <param name="key">The key.</param>
		/// <param name="caption">The caption.</param>
		/// <param name="tooltip">The tooltip.</param>
		/// <param name="pictureID">The small image.</param>
		/// <param name="onClick">The event handler for OnClick.</param>
		/// <returns></returns>
		MenuItem AddContextMenuItem(string key, string caption, string tooltip, string pictureID,
			MenuItem.OnClickEventHandler onClick);
	}
}
