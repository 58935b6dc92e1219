/*
 * A text box with two buttons for choosing a single SelectableItemInfo. The combo button, and
 * validation of changed text, call info.SelectItemFunc inside the interactive context. The glyph
 * button shows the selected item by Id. Init must run before the buttons or validation are used,
 * since both read info.
 */
using System;
using System.ComponentModel;
using OblaTec.BW2Browser;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.Explorer;
using Nortavex.Utils;

namespace Nortavex.Controls.SelectionItem
{
	/// <summary>
	///     Редактор объекта выбора
	/// </summary>
	internal class SelectionItemEdit : ButtonEdit, INotifyPropertyChanged
	{
		private readonly IInteractiveContext interactiveContext;
		private SelectionItemEditInfo info;
        private SelectableItemInfo? selectedItem;

		/// <summary>
		///     Конструктор
		/// </summary>
        public SelectionItemEdit()
        {
	        interactiveContext = ContainerFactory.GetItem<IInteractiveContext>();
        }

		/// <summary>
		///     Выбранный объект
		/// </summary>
        public SelectableItemInfo? SelectedItem
		{
			get => selectedItem;
			// Setting also shows the item's name as text (null when there is none) and always
			// raises PropertyChanged, even when the value is unchanged.
			set
			{
				selectedItem = value;
				EditValue = selectedItem?.Name;
				PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(SelectedItem)));
			}
		}

		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		///     Инициализирует компонент
		/// </summary>
		public void Init(SelectionItemEditInfo info)
		{
			this.info = info;
			
			Properties.Buttons.Clear();
			var buttonView = new EditorButton(ButtonPredefines.Combo);
			buttonView.Click += (s, e) =>
				{
					// The text typed so far is passed as the search string; whatever
					// SelectItemFunc returns, including null, replaces the selection.
					var searchText = EditValue?.ToString();
					interactiveContext.ExecuteAsInteractive(
						i => {
							SelectedItem = this.info.SelectItemFunc(i, SelectedItem, searchText);
						});
				};
			Properties.Buttons.Add(buttonView);
			buttonView = new EditorButton(ButtonPredefines.Glyph, this.info.OpenSelectedItemCaption.Text)
			{
				ImageOptions =
				{
					Image = this.info.OpenSelectedItemCaption.Image
				}
			};
			buttonView.Click += async (s, e) => 
			{
				var item = SelectedItem;
				if (item == null)
				{
					return;
				}
				// An item with Id 0 has nothing to open, so the button does nothing.
				if (item.Value.Id == 0)
				{
					return;
				}
				await interactiveContext.ExecuteAsInteractiveAsync(
					async i => 
					{
						await this.info.ShowSelectedItemAction(i, item.Value.Id);
					});
			};
			Properties.Buttons.Add(buttonView);
		}
		
        protected override void OnValidating(CancelEventArgs e)
        {
            var searchText = EditValue?.ToString();
            // Selects again only when the typed text differs from the selected name, for example
            // "Alp" typed while "Alpha" is selected; matching text keeps the selection.
            if (!searchText.IsEmpty() && 
                searchText != SelectedItem?.Name)
            {
                interactiveContext.ExecuteAsInteractive(
                    i => 
                    {
                        SelectedItem = info.SelectItemFunc(i, SelectedItem, searchText);
                    });
            }
            base.OnValidating(e);
        }

        protected override void Dispose(bool disposing)
        {
	        base.Dispose(disposing);
	        // The interactive context belongs to this editor and is disposed only on explicit
	        // disposal.
	        if (!disposing)
	        {
				return;
	        }
	        interactiveContext?.Dispose();
        }
	}
}
