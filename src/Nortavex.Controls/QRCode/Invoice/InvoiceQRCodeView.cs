/*
 * Shows the model's invoice QR-code items as editable cards in a modal form. GetLayoutItem binds
 * Model.Items through a BindingSource and adds one card field per item property. The account field
 * gets browse and create buttons that call the model's actions for the focused card. After an
 * action reports success, the bindings are refreshed so the changed item is redrawn. The form
 * height grows when there is more than one item.
 */
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Menu;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout;
using DevExpress.XtraLayout;
using Nortavex.Controls.ListOfItems;
using Nortavex.Controls.ListOfItems.Card;
using Nortavex.Utils;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace Nortavex.Controls.QRCode.Invoice
{
    /// <summary>
    /// Представление окна информации для заполнения QR-кода счета на оплату
    /// </summary>
    class InvoiceQRCodeView : ModalViewBase<InvoiceQRCodeModelLayout, InvoiceQRCodeModelItem, InvoiceQRCodeModel>, IInvoiceQRCodeView
    {
        /// <summary>
        /// Set from the constructor argument only when it is a CardView; View, Control and Init
        /// used below belong to that class.
        /// </summary>
        private Nortavex.Controls.ListOfItems.Card.CardView cardView;

        public InvoiceQRCodeView(Nortavex.Controls.ListOfItems.Card.ICardView cardView) 
		{
			this.cardView = cardView as Nortavex.Controls.ListOfItems.Card.CardView;
		}
		
		
		/// <summary>
        /// Возвращает значок формы
        /// </summary>
        protected override Icon GetFormIcon()
        {
            // Returns a copy of the layout icon, so the form gets its own Icon instance rather
            // than the layout's.
            return Model.Layout.ViewIcon.Clone() as Icon;
        }

        /// <summary>
        /// Возвращает размер формы
        /// </summary>
        protected override Size GetFormSize()
        {
            // Width is fixed at 500; a single item (or none) gives 500×330, while two or more
            // items double the height to 660.
            return new Size(500, Model.Items.Count > 1 ? 660 : 330);
        }

        /// <summary>
        /// Возвращает текущий элемент
        /// </summary>
        protected override InvoiceQRCodeModelItem GetItem()
        {
            // The focused card's row, or null when no card is focused or the row is not an
            // InvoiceQRCodeModelItem; the account buttons pass this to the model actions.
            return cardView.View.GetFocusedRow() as InvoiceQRCodeModelItem;
        }

        /// <summary>
        /// Возвращает элемент представления на основе страницы карточек
        /// </summary>
        protected override BaseLayoutItem GetLayoutItem(LayoutControl layoutControl)
        {
            var bindingSource = new BindingSource 
            {
                DataSource = Model.Items
            };
            // The binding source is created on each call and released together with the form.
            Disposed += (s, e) =>
            {
                bindingSource.Dispose();
            };
            // Init receives the skin, background colour and a callback that declares the card
            // fields in display order; the account editor is built inside that callback too.
            cardView.Init(Model.Layout.Skin, Model.Layout.BackColor, 
                () => 
                {
                    //Инициализация свойств представления
                    cardView.AddColumn(new AddColumnInfo()
                        {
                            Caption = new ColumnCaptionInfo() { Text = Model.Layout.CreditorCaption },
                            FieldName = nameof(InvoiceQRCodeModelItem.CreditorInfo)
                        });
                    cardView.AddColumn(new AddColumnInfo()
                    {
                        Caption = new ColumnCaptionInfo() { Text = Model.Layout.AccountCaption },
                        FieldName = nameof(InvoiceQRCodeModelItem.AccountName)
                    });
                    var column = cardView.View.Columns[nameof(InvoiceQRCodeModelItem.AccountName)];
                    // A button editor with its text box hidden shows the account name but lets it
                    // change only through the buttons.
                    var repositoryItemButtonEdit = new RepositoryItemButtonEdit
                    {
                        TextEditStyle = TextEditStyles.HideTextEditor
                    };
                    // Default buttons are removed so only buttons for non-null model actions
                    // appear; with both actions null the editor has no buttons.
                    repositoryItemButtonEdit.Buttons.Clear();
                    var buttons = new List<EditorButton>();
                    if(Model.BrowseAccountAction != null)
                    {
                        var buttonBrowseAccount = new EditorButton
                        {
                            Kind = ButtonPredefines.Glyph,
                            ImageOptions = { Image = Model.Layout.BrowseAccountImage.Clone() as Image },
                        };
                        buttonBrowseAccount.Click += (s, e) =>
                        {
                            // A false result means nothing changed, so the card is left as it is.
                            if (!Model.BrowseAccountAction(GetItem()))
                            {
                                return;
                            }
                            // ResetBindings(false) re-reads every bound item, redrawing the name
                            // and any other field the action changed, without rebuilding the card
                            // fields; Activate then returns focus to this form.
                            bindingSource.ResetBindings(false);
                            Activate();
                        };
                        buttons.Add(buttonBrowseAccount);
                    }
                    if (Model.CreateAccountAction != null)
                    {
                        var buttonCreateNewAccount = new EditorButton
                        {
                            Kind = ButtonPredefines.Glyph,
                            ImageOptions = { Image = Model.Layout.CreateAccountImage.Clone() as Image },
                        };
                        buttonCreateNewAccount.Click += (s, e) =>
                        {
                            if (!Model.CreateAccountAction(GetItem()))
                            {
                                return;
                            }
                            bindingSource.ResetBindings(false);
                            Activate();
                        };
                        buttons.Add(buttonCreateNewAccount);
                    }
                    if (!buttons.IsEmpty())
                    {
                        repositoryItemButtonEdit.Buttons.AddRange(buttons.ToArray());
                        repositoryItemButtonEdit.ButtonsStyle = BorderStyles.UltraFlat;
                    }
                    cardView.View.GridControl.RepositoryItems.Add(repositoryItemButtonEdit);
                    column.ColumnEdit = repositoryItemButtonEdit;
                    // Buttons are drawn only on the focused card, which is the row GetItem hands
                    // to the actions.
                    column.ShowButtonMode = ShowButtonModeEnum.ShowForFocusedRow;
                    cardView.AddColumn(new AddColumnInfo()
                        {
                            Caption = new ColumnCaptionInfo() { Text = Model.Layout.IbanCaption },
                            FieldName = nameof(InvoiceQRCodeModelItem.Iban)
                        });
                    cardView.AddColumn(new AddColumnInfo()
                    {
                        Caption = new ColumnCaptionInfo() { Text = Model.Layout.ReferenceCaption },
                        FieldName = nameof(InvoiceQRCodeModelItem.ReferenceNumber)
                    });
                    cardView.AddColumn(new AddColumnInfo()
                    {
                        Caption = new ColumnCaptionInfo() { Text = Model.Layout.AmountCaption },
                        FieldName = nameof(InvoiceQRCodeModelItem.Amount)
                    });
                    cardView.AddColumn(new AddColumnInfo()
                    {
                        Caption = new ColumnCaptionInfo() { Text = Model.Layout.CurrencyCaption },
                        FieldName = nameof(InvoiceQRCodeModelItem.CurrencyCode)
                    });
                    cardView.AddColumn(new AddColumnInfo()
                    {
                        Caption = new ColumnCaptionInfo() { Text = Model.Layout.MessageCaption },
                        FieldName = nameof(InvoiceQRCodeModelItem.Message)
                    });
                    cardView.AddColumn(new AddColumnInfo()
                    {
                        Caption = new ColumnCaptionInfo() { Text = Model.Layout.InformationCaption },
                        FieldName = nameof(InvoiceQRCodeModelItem.Information)
                    });
                    // Sets each card's minimum size to 430×210, inside the 500-pixel form width.
                    cardView.InitCardMinSize(new Size(430, 210));
                }
            );
            var control = cardView.Control;
            cardView.View.OptionsFind.AlwaysVisible = false;
            // The view is editable, but the loop below turns editing off for every column without
            // a custom editor, so only columns such as AccountName, whose ColumnEdit was set in
            // the callback, accept input; the loop expects Init to have added the columns already.
            cardView.View.OptionsBehavior.Editable = true;
            foreach (LayoutViewColumn column in cardView.View.Columns)
            {
                column.OptionsColumn.AllowEdit = column.ColumnEdit != null;
            }
            cardView.Model = bindingSource;
            // The card control fills the layout item, and its caption is hidden.
            var item = layoutControl.AddItem(string.Empty, control);
            item.TextVisible = false;
            return item;
        }
    }
}
