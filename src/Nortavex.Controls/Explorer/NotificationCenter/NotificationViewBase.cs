/*
 * Base control for notification lists that holds a card view and a skin given by the derived
 * class. It builds a top toolbar with an edit switch and a select-all button, and keeps the card
 * view's edit mode and selection in step with them. InitBar creates both buttons, so it must run
 * before they are used. changeCountAction must be assigned before RemoveViewItemIfExists is
 * called, because it is invoked without a null check.
 */
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraBars;
using Nortavex.Controls.Explorer.DesktopItemView;
using Nortavex.Controls.Helpers;
using OblaTec.BW2Browser.Skin;

namespace Nortavex.Controls.Explorer.NotificationCenter
{
    /// <summary>
    /// Представление для уведомлений.
    /// </summary>
    internal abstract class NotificationViewBase : UserControl
    {
        protected readonly INotificationCardView cardView;
        protected readonly ISkin skin;
        protected BarToggleSwitchItem buttonEdit;
        protected BarButtonItem buttonSelectAll;
        /// <summary>
        /// Receives the number of notifications left after a removal, for example 3 after one of 4
        /// is removed.
        /// </summary>
        protected System.Action<int> changeCountAction;

        protected NotificationViewBase(INotificationCardView cardView, ISkin skin)
        {
            this.skin = skin;
            this.cardView = cardView;
        }

        /// <summary>
        /// Инициализировать меню действий.
        /// </summary>
        /// <param name="editSwitchText">Текст кнопки редактирования.</param>
        /// <param name="selectAllButtonText">Текст выбора всех кнопок.</param>
        protected void InitBar(string editSwitchText, string selectAllButtonText)
        {
            // Form = this binds the manager to this control, so its bars dock here. The
            // customization options are switched off so users cannot rearrange or delete the
            // toolbar.
            BarManager barManager = new BarManager
            {
                AllowCustomization = false,
                AllowMoveBarOnToolbar = false,
                AllowQuickCustomization = false,
                ShowCloseButton = false,
                Form = this
            };
            // BeginUpdate and EndUpdate batch the bar, menu and item setup below into a single
            // update.
            barManager.BeginUpdate();

            var menuBar = new Bar(barManager, "EditMenu")
            {
                DockStyle = BarDockStyle.Top,
                CanDockStyle = BarCanDockStyle.Top
            };
            menuBar.OptionsBar.AllowQuickCustomization = false;
            menuBar.OptionsBar.DisableCustomization = true;
            menuBar.OptionsBar.AllowDelete = false;
            barManager.MainMenu = menuBar;

            buttonEdit = new BarToggleSwitchItem
            {
                Caption = editSwitchText,
                Checked = false,
                Manager = barManager,
            };
            // Each toggle of the switch flows through ButtonEditCheckedChanged into
            // cardView.EditMode.
            buttonEdit.CheckedChanged += ButtonEditCheckedChanged;

            buttonSelectAll = new BarButtonItem(barManager, selectAllButtonText);
            buttonSelectAll.ItemClick += ButtonSelectAllItemClick;

            menuBar.AddItems(buttonEdit, buttonSelectAll);
            barManager.EndUpdate();
        }

        /// <summary>
        /// Обработка смены режима редактирования для карточного представления.
        /// </summary>
        /// <param name="sender">Объект кнопки изменения режима редактирования.</param>
        /// <param name="e">Событие изменения режима редактирования.</param>
        protected void ButtonEditCheckedChanged(object sender, ItemClickEventArgs e)
        {
            // Only a toggle switch sender is handled; any other sender leaves edit mode unchanged.
            if (!(sender is BarToggleSwitchItem editSwitchButton))
            {
                return;
            }

            cardView.EditMode = editSwitchButton.Checked;
        }

        /// <summary>
        /// Обработка нажатия на кнопку выбора всех.
        /// </summary>
        /// <param name="sender">Объект кнопки выбора всех объектов.</param>
        /// <param name="e">Событие нажатия на кнопку выбора всех объектов.</param>
        protected void ButtonSelectAllItemClick(object sender, ItemClickEventArgs e)
        {
            // Checking the switch first turns edit mode on through ButtonEditCheckedChanged, so
            // multi-select is enabled before every card is selected.
            buttonEdit.Checked = true;
            cardView.SelectAll();
        }

        /// <summary>
        /// Удалить элемент, если он есть.
        /// </summary>
        /// <param name="id">Идентификатор уведомления.</param>
        protected void RemoveViewItemIfExists(long id)
        {
            // If the model is not a collection of NotificationViewItem, the method returns early
            // and the count callback is not raised.
            if (!(cardView.Model is System.Collections.Generic.ICollection<NotificationViewItem> notificationViewItems))
            {
                return;
            }
            // Only the first item with a matching id is removed. If no item matches, nothing is
            // removed, but the count is still reported.
            var viewItem = notificationViewItems.FirstOrDefault(t => t.Id == id);
            if (viewItem != null)
            {
                notificationViewItems.Remove(viewItem);
            }

            changeCountAction(notificationViewItems.Count);
            this.SafeInvoke(c =>
            {
                // The shortened collection is assigned back to cardView.Model, wrapped in
                // SafeInvoke, after the count has been reported.
                cardView.Model = notificationViewItems;
            }, true);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                // Handlers are detached and the card selection released only on an explicit
                // dispose. The null checks cover a view whose InitBar never ran.
                cardView?.DisposeCardSelection();
                if (buttonEdit != null)
                {
                    buttonEdit.CheckedChanged -= ButtonEditCheckedChanged;
                }

                if (buttonSelectAll != null)
                {
                    buttonSelectAll.ItemClick -= ButtonSelectAllItemClick;
                }
            }

            base.Dispose(disposing);
        }
    }
}
