/*
 * Notification card view that ties its edit mode to the grid's multi-select option and passes
 * border colour changes on to its style manager.
 */
using System.Drawing;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Layout;
using Nortavex.Controls.Explorer.DesktopItemView;
using Nortavex.Controls.ListOfItems.Card;

namespace Nortavex.Controls.Explorer.NotificationCenter
{
    /// <summary>
    /// Представление карточек уведомлений.
    /// </summary>
    internal class NotificationCardView : CardView, INotificationCardView
    {
        /// <inheritdoc />
        public NotificationCardView(INotificationCardViewStyleManager viewStyleManager) : base(viewStyleManager)
        {
        }

        /// <inheritdoc />
        public bool EditMode
        {
            // Edit mode has no field of its own and is read back from MultiSelect.
            get => View.OptionsSelection.MultiSelect;
            set
            {
                View.OptionsSelection.MultiSelect = value;
                // Turning edit mode off also drops the current selection, so cards picked while
                // editing do not stay highlighted once single selection returns.
                if (!value)
                {
                    View.ClearSelection();
                }
            }
        }

        /// <inheritdoc />
        public void SetBorderColor(Color value)
        {
            (ViewStyleManager as INotificationCardViewStyleManager)?.SetBorderColor(value);
        }

        /// <inheritdoc />
        public void SelectAll()
        {
            View.SelectAll();
        }
    }
}
