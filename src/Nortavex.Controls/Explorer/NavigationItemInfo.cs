using Nortavex.Controls;
using Nortavex.Controls.Explorer;

namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Элемент ответственности до 4.1.
    /// </summary>
    public class NavigationItemInfo : CaptionInfo
    {
        /// <summary>
        /// When subscribed, ChangeText passes the new text to the handler and leaves Text
        /// untouched.
        /// </summary>
        internal event System.Action<string> OnTextChanged;

        /// <summary>
        /// Int32 ID группы/uri элемента.
        /// </summary>
        public string GroupName { get; set; }

        /// <summary>
        /// Int64 ID элемента.
        /// </summary>
        public long Id { get; set; }

        /// <summary>
        /// URI родителя.
        /// </summary>
        public string GroupURI { get; set; }

        /// <summary>
        /// Int64 ID фильтра для отображения.
        /// </summary>
        public long BusinessObjectId { get; set; }

        /// <summary>
        /// Находится ли в избранном.
        /// </summary>
        public bool IsFavorite { get; set; }

        /// <summary>
        /// SQL запрос для подсчета записей для фильтра в навигации.
        /// </summary>
        public string CountSql { get; set; }

        /// <summary>
        /// Является ли счетчик постоянным отображением.
        /// </summary>
        public bool CounterIsPersistent { get; set; }

        /// <summary>
        /// Меняет текст элемента.
        /// </summary>
        /// <param name="value">Новый текст.</param>
        public void ChangeText(string value)
        {
            // With no handler the property is set directly; otherwise only the handler is called,
            // so Text changes only if it sets it.
            if (OnTextChanged == null)
            {
                Text = value;
            }
            else
            {
                OnTextChanged?.Invoke(value);
            }
        }
    }
}
