namespace Nortavex.Controls.Explorer.DesktopItemView.Extentions
{
    using System;
    using global::Nortavex.Controls.Explorer.DesktopItemViews.Organizer;
    using DevExpress.XtraScheduler;

    /// <summary>
    /// Методы расширения для работы с экземпляром класса <see cref="Appointment"/>.
    /// </summary>
    public static class AppointmentExtensions
    {
        /// <summary>
        /// Вернуть информацию об исходном элементе, связанном с <paramref name="appointment"/>.
        /// </summary>
        /// <param name="appointment">Экземпляр <see cref="Appointment"/>.</param>
        /// <returns>Информация об исходном элементе связанном с <paramref name="appointment"/>.</returns>
        public static MyTimeRecordsItemInfo GetSourceItem(this Appointment appointment)
        {
            // Throws rather than returning null for a missing appointment; a missing custom field
            // still yields null from the cast.
            if (appointment == null)
            {
                throw new ArgumentNullException(nameof(appointment));
            }

            // The custom field key is the property name "SourceItem"; a value of another type
            // throws InvalidCastException.
            return (MyTimeRecordsItemInfo)appointment.CustomFields["SourceItem"];
        }

        /// <summary>
        ///  Установить информацию об исходном элементе, связанном с <paramref name="appointment"/>.
        /// </summary>
        /// <param name="appointment">Экземляр <see cref="Appointment"/>.</param>
        /// <param name="item">Исходный элемент, связанный с <paramref name="appointment"/>.</param>
        public static void SetSourceItem(this Appointment appointment, MyTimeRecordsItemInfo item)
        {
            if (appointment == null)
            {
                throw new ArgumentNullException(nameof(appointment));
            }

            // Null items are rejected, so a field set here is never null.
            if (item == null)
            {
                throw new ArgumentNullException(nameof(item));
            }

            appointment.CustomFields["SourceItem"] = item;
        }
    }
}
