using System;

namespace Nortavex.Connectivity.Mime.Mail
{
    /// <summary>
    /// Класс содержит имена заголовков сообщений системы
    /// </summary>
    public static class PrimeHeaders
    {
        /// <summary>
        /// Заголовок для пометки письма как внутренней почты системы
        /// </summary>
        public static readonly string DeliverAsPrivate = "x-bw2-deliver-as-private";

        /// <summary>
        /// Заголовок со значением Id измерения "Icon" сообщений центра обработки писем.
        /// </summary>
        /// <remarks>Значение будет заполнено только для первого сообщения каждого разговора</remarks>
        public static readonly string IconDimensionId = "x-bw2-props-activity-icon-dimension-id";
        /// <summary>
        /// Заголовок со значением Id измерения "Status" для сообщения в центре обработки писем.
        /// </summary>
        /// <remarks>Значение будет заполнено только для первого сообщения каждого разговора</remarks>
        public static readonly string StatusDimensionId = "x-bw2-props-activity-status-dimension-id";

        /// <summary>
        /// Заголовок со значением Id измерения "Flag" для сообщения в центре обработки писем.
        /// </summary>
        public static readonly string FlagDimensionId = "x-bw2-props-activity-flag-dimension-id";

        /// <summary>
        /// Заголовок с ключевыми словами сообщения центра обработки писем.
        /// </summary>
        public static readonly string Keywords = "x-bw2-props-activity-keywords";

        /// <summary>
        /// Заголовок с датой начала выполнения задачи (пустая дата - нет задачи)
        /// </summary>
        public static readonly string DateStart = "x-bw2-props-activity-datestart";

        /// <summary>
        /// Заголовок с Id отправителя сообщения
        /// </summary>
        public static readonly string Sender = "x-bw2-sender";

        /// <summary>
        /// Заголовок с ID портала отправителя
        /// </summary>
        public static readonly string SenderPortalGuid = "x-bw2-sender-portalguid";

        public static bool IsPrimeHeader(string name)
        {
            if (string.IsNullOrEmpty(name))
            {
                throw new ArgumentNullException(nameof(name));
            }

            if (name.StartsWith("x-bw2", StringComparison.InvariantCultureIgnoreCase))
            {
                return true;
            }

            return false;
        }
    }
}
