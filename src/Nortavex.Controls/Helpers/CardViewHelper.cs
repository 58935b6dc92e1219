/*
 * Extension methods that configure the DevExpress LayoutView behind an ICardView.
 * InitCardOptionsView sets the card look and makes every column present at that moment read-only.
 * InitCardActions adds an unbound "CardActions" column whose image combo box lists actions, and
 * picking one runs it for every selected card. While that editor is open, the static
 * ViewSelectionChanging handler keeps the selection from being removed. DisposeCardSelection
 * detaches that handler. If InitCardOptionsView runs after InitCardActions, its loop also sets
 * AllowEdit false on the actions column.
 */
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraEditors;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraLayout;
using DevExpress.XtraLayout.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.BW2Client.Extensions;
using Nortavex.Controls.ListOfItems.Card;
using Nortavex.Utils;

namespace Nortavex.Controls.Helpers
{
    public static class CardViewHelper
    {
        /// <summary>
        /// Applied to all four sides of the template card in InitCardOptionsView.
        /// </summary>
        private const int CardPadding = 11;
        /// <summary>
        /// Name of the added column; ViewSelectionChanging also uses it to tell when focus is in
        /// the actions editor.
        /// </summary>
        private const string CardActionsColumnName = "CardActions";
        /// <summary>
        /// It inits the card actions.
        /// </summary>
        /// <typeparam name="TItem">The type of the item.</typeparam>
        /// <param name="source">The source.</param>
        /// <param name="interactiveContext">The interactive context.</param>
        /// <param name="contextButtonImage">The context button image.</param>
        /// <param name="parentFieldName">Name of the parent field.</param>
        /// <param name="itemActions">The item actions.</param>
        /// <exception cref="System.ArgumentNullException">source</exception>
        public static void InitCardActions<TItem>(this ICardView source, IInteractiveContext interactiveContext, System.Drawing.Image contextButtonImage, string parentFieldName, IEnumerable<ItemActionInfo<TItem>> itemActions)
        {
            // Only a null source is checked here; source must also be a CardView, since the
            // as-cast result is dereferenced directly.
            if (source == null)
            {
                throw new ArgumentNullException(nameof(source));
            }

            LayoutView view = (source as CardView).View;
            // Paired with DisposeCardSelection, which removes this static handler again.
            view.SelectionChanging += ViewSelectionChanging;
            var cardActionsColumn = view.Columns.AddVisible(CardActionsColumnName);
            cardActionsColumn.Caption = string.Empty;
            cardActionsColumn.LayoutViewField.TextVisible = false;
            cardActionsColumn.OptionsFilter.AllowFilter = false;
            cardActionsColumn.OptionsColumn.AllowSort = DefaultBoolean.False;
            // The column must stay editable so its combo box can open on a card.
            cardActionsColumn.OptionsColumn.AllowEdit = true;
            cardActionsColumn.OptionsColumn.ReadOnly = false;
            // With Custom constraints, the equal Min and Max sizes fix the field at 20 by 20.
            cardActionsColumn.LayoutViewField.SizeConstraintsType = SizeConstraintsType.Custom;
            cardActionsColumn.LayoutViewField.MinSize = new System.Drawing.Size(20, 20);
            cardActionsColumn.LayoutViewField.MaxSize = new System.Drawing.Size(20, 20);
            // ShowAlways draws the button on every card, not only on the focused one.
            cardActionsColumn.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowAlways;
            cardActionsColumn.AppearanceCell.BackColor = System.Drawing.Color.Transparent;
            cardActionsColumn.AppearanceCell.BackColor2 = System.Drawing.Color.Transparent;
            cardActionsColumn.AppearanceCell.BorderColor = System.Drawing.Color.Transparent;

            // parentFieldName must name an existing column, because parentColumn is dereferenced
            // on the next line.
            LayoutViewColumn parentColumn = view.Columns[parentFieldName];

            // Puts the actions field inside the parent field's group, to its right.
            cardActionsColumn.LayoutViewField.Move(parentColumn.LayoutViewField, InsertType.Right, MoveType.Inside);

            var repoItemImageComboBox1 = new RepositoryItemImageComboBox();
            var imageCollection1 = new ImageCollection();
            repoItemImageComboBox1.LookAndFeel.Style = LookAndFeelStyle.UltraFlat;
            repoItemImageComboBox1.LookAndFeel.UseDefaultLookAndFeel = false;
            repoItemImageComboBox1.SmallImages = imageCollection1;
            repoItemImageComboBox1.TextEditStyle = TextEditStyles.DisableTextEditor;
            repoItemImageComboBox1.BorderStyle = BorderStyles.NoBorder;
            repoItemImageComboBox1.ButtonsStyle = BorderStyles.NoBorder;
            // Each combo entry's value is its action delegate, so choosing an entry raises this
            // with that delegate as NewValue.
            repoItemImageComboBox1.EditValueChanging += async (s, e) =>
            {
                // A null or foreign value gives a null delegate, and nothing is run for it.
                Func<OblaTec.BW2Browser.IInteractive, TItem, System.Threading.Tasks.Task> action = e.NewValue as Func<OblaTec.BW2Browser.IInteractive, TItem, System.Threading.Tasks.Task>;
                if (action == null)
                {
                    return;
                }
                // The action applies to all selected cards, not just the one whose button was
                // used; with 3 cards selected, it runs 3 times.
                int[] selectedRowHandels = view.GetSelectedRows();
                // Every selected row must be a TItem, or the cast throws.
                List<TItem> itemsList = selectedRowHandels.Select(x => (TItem)view.GetRow(x)).ToList();
                // Cleared before the first await, while the event is still being raised, so the
                // editor keeps no delegate and picking the same action again is still a change.
                e.NewValue = null;
                foreach (var item in itemsList)
                {
                    // Items run one after another; each action is awaited before the next starts.
                    await interactiveContext.ExecuteAsInteractiveAsync(async i => await action(i, item));
                }
                // Runs only after every item's action has finished.
                view.ClearSelection();
            };
            // The running index ties each entry to the image added at the same position in
            // imageCollection1.
            int index = 0;
            foreach (var itemAction in itemActions)
            {
                repoItemImageComboBox1.Items.Add(itemAction.Text, itemAction.Action, index);
                imageCollection1.AddImage(itemAction.Image);
                index++;
            }

            // Registers the editor with the grid so the column can use it.
            view.GridControl.RepositoryItems.Add(repoItemImageComboBox1);

            // Buttons[0] is the editor's default drop-down button; it is restyled into a
            // transparent glyph button showing contextButtonImage.
            var buttonEditorButton = repoItemImageComboBox1.Buttons[0];
            buttonEditorButton.Appearance.BackColor = System.Drawing.Color.Transparent;
            buttonEditorButton.Appearance.BackColor2 = System.Drawing.Color.Transparent;
            buttonEditorButton.Appearance.BorderColor = System.Drawing.Color.Transparent;
            buttonEditorButton.Appearance.Options.UseBackColor = true;
            buttonEditorButton.Appearance.Options.UseBorderColor = true;
            buttonEditorButton.AppearancePressed.BackColor = System.Drawing.Color.Transparent;
            buttonEditorButton.AppearancePressed.BackColor2 = System.Drawing.Color.Transparent;
            buttonEditorButton.AppearancePressed.BorderColor = System.Drawing.Color.Transparent;
            buttonEditorButton.AppearancePressed.Options.UseBackColor = true;
            buttonEditorButton.AppearancePressed.Options.UseBorderColor = true;
            buttonEditorButton.Kind = ButtonPredefines.Glyph;
            buttonEditorButton.ImageOptions.Image = contextButtonImage;
            cardActionsColumn.ColumnEdit = repoItemImageComboBox1;
        }

        /// <summary>
        /// Cancels a deselection while the actions editor is active on a focused, selected card, so
        /// the cards an action will be run for stay selected.
        /// </summary>
        private static void ViewSelectionChanging(object sender, DevExpress.Data.SelectionChangingEventArgs e)
        {
            // Only removals are examined; added or refreshed selections pass through.
            if (e.Action != System.ComponentModel.CollectionChangeAction.Remove)
            {
                return;
            }
            if (!(sender is LayoutView view))
            {
                return;
            }
            if (CardActionsColumnName.Equals(view.FocusedColumn?.FieldName) && view.ActiveEditor is ImageComboBoxEdit && view.IsRowSelected(view.FocusedRowHandle))
            {
                e.Cancel = true;
            }
        }

        /// <summary>
        /// It inits the card options view.
        /// </summary>
        /// <param name="source">The source.</param>
        /// <param name="textFieldName">Name of the text field.</param>
        public static void InitCardOptionsView(this ICardView source, string textFieldName)
        {
            // Like InitCardActions, this needs a CardView source, because the cast is dereferenced
            // directly.
            var view = (source as CardView).View;
            view.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
            // The view must be editable for the actions column to open; AllowEdit false in the
            // loop keeps the data columns read-only.
            view.OptionsBehavior.Editable = true;
            view.OptionsView.ShowCardCaption = false;
            view.OptionsFind.AllowFindPanel = false;
            view.OptionsFind.AlwaysVisible = false;
            view.OptionsView.AllowHotTrackFields = false;
            view.OptionsView.FocusRectStyle = DevExpress.XtraGrid.Views.Layout.FocusRectStyle.OneColor;
            view.OptionsView.CardsAlignment = CardsAlignment.Near;
            view.OptionsView.ContentAlignment = System.Drawing.ContentAlignment.TopCenter;
            view.TemplateCard.Padding = new Padding(CardViewHelper.CardPadding);
            view.TemplateCard.Spacing = new DevExpress.XtraLayout.Utils.Padding(0);
            // Covers only the columns added so far.
            foreach (LayoutViewColumn column in view.Columns)
            {
                column.OptionsColumn.AllowEdit = false;
                column.LayoutViewField.TextVisible = false;
                column.LayoutViewField.Padding = new Padding(0);
                column.LayoutViewField.Spacing = new Padding(0);

                // When a text field is named, only that column gets a four-line borderless memo
                // editor.
                if (!textFieldName.IsEmpty() && column.FieldName == textFieldName)
                {
                    var memoEdit = new DevExpress.XtraEditors.Repository.RepositoryItemMemoEdit();
                    memoEdit.Padding = new System.Windows.Forms.Padding(0);
                    memoEdit.MaskBoxPadding = new System.Windows.Forms.Padding(0);
                    memoEdit.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder;
                    memoEdit.LinesCount = 4;
                    // Taken once from the current grid width; e.g. a 300-pixel grid gives 256.
                    column.LayoutViewField.EditorPreferredWidth = view.GridControl.Size.Width - 44;
                    view.GridControl.RepositoryItems.Add(memoEdit);
                    column.ColumnEdit = memoEdit;
                }
            }
        }

        /// <summary>
        /// It disposes the card selection.
        /// </summary>
        /// <param name="source">The source.</param>
        public static void DisposeCardSelection(this ICardView source)
        {
            // The null-conditional makes a null or non-CardView source a no-op.
            LayoutView view = (source as CardView)?.View;
            if (view != null)
            {
                // Removing the handler when it was never attached does nothing.
                view.SelectionChanging -= ViewSelectionChanging;
            }
        }
    }
}
