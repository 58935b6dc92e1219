using System;
using System.Threading.Tasks;
using OblaTec.BW2Browser;
using Nortavex.Controls.Explorer;

namespace Nortavex.Controls.SelectionItem
{
	/// <summary>
	/// This is a value type, so the editor uses a nullable for "nothing selected". An Id of 0 means
	/// there is nothing to open.
	/// </summary>
	public struct SelectableItemInfo
	{
		public long Id { get; set; }
		public string Name { get; set; }
		public string PictureKey { get; set; }

	}

	/// <summary>
	/// SelectItemFunc receives the current selection and the typed text and returns the new
	/// selection. A null result clears the selection.
	/// </summary>
	internal class SelectionItemEditInfo
	{
		/// <summary>
		///     Заголовок кнопки открытия выбранного объекта
		/// </summary>
		public CaptionInfo OpenSelectedItemCaption { get; set; }

		/// <summary>
		///     Делегат отображения выбранного объекта
		/// </summary>
		public Func<IInteractive, long, Task> ShowSelectedItemAction { get; set; }

		/// <summary>
		///     Функция для выбора объекта
		/// </summary>
		public Func<IInteractive, SelectableItemInfo?, string, SelectableItemInfo?> SelectItemFunc { get; set; }
	}
}
