using DevExpress.XtraGrid.Views.Layout;
using Nortavex.Controls.Style;

namespace Nortavex.Controls.Explorer.NotificationCenter
{
    /// <summary>
    /// Style manager for the notification card layout; it sets the border color separately from the
    /// shared style.
    /// </summary>
    internal interface INotificationCardViewStyleManager: IViewStyleManager<LayoutView>
    {
        /// <summary>
        /// Установка цвета границ карточки
        /// </summary>
        /// <param name="value">Цвет границы карточки</param>
        void SetBorderColor(System.Drawing.Color value);
    }
}
