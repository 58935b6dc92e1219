using System;
using System.Threading.Tasks;
using Nortavex.BW2Client.Extensions;
using System.Windows.Forms;

namespace Nortavex.Controls.Explorer.NotificationCenter
{
    /// <summary>
    /// A notification list that builds its control asynchronously and reports count changes through
    /// a callback.
    /// </summary>
    public interface INotificationView
    {
        /// <summary>
        /// Заголовок
        /// </summary>
        string Text { get; }
        /// <summary>
        /// Информация
        /// </summary>
        NotificationViewInfo Info { get; }
        /// <summary>
        /// Получить контрол списка уведомлений
        /// </summary>
        /// <param name="interactiveContext"></param>
        /// <param name="changeCountAction"></param>
        /// <returns></returns>
        Task<Control> GetControl(IInteractiveContext interactiveContext, Action<int> changeCountAction);
    }

    /// <summary>
    /// The typed Init lets each view take only its own NotificationViewInfo subtype.
    /// </summary>
    public interface INotificationView<TViewInfo>: INotificationView
        where TViewInfo : NotificationViewInfo
    {
        void Init(TViewInfo info);
    }
}
