using System.Windows.Forms;

namespace Nortavex.Controls.Preview
{
    /// <summary>
    /// Интерфейс вью контрол
    /// </summary>
    /// <typeparam name="TModel">Тип модели</typeparam>
    public interface IViewControl<TModel>
    {
        /// <summary>
        /// Возвращает контрол
        /// </summary>
        Control Control { get; }
        /// <summary>
        /// Возвращает или задает модель данных
        /// </summary>
        TModel Model { get; set; }
    }
}
