using OblaTec.BW2Browser;

namespace Nortavex.Controls.Preview.Account
{
    /// <summary>
    /// Account widget whose model is an EditableAccountWidgetModel.
    /// </summary>
    public interface IEditableAccountWidget : IViewControl<EditableAccountWidgetModel>
    {
        /// <summary>
        /// Инициализирует виджет
        /// </summary>
        /// <param name="info">Объект для инициализации</param>
        void Init(EditableAccountWidgetInfo info);
    }
}
