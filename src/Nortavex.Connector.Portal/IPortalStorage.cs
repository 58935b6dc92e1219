using OblaTec.BusinessSuite.Activities;
using OblaTec.BW2Browser.Database;
using System;
using Nortavex.Connector.Portal.Settings;
using Nortavex.ObjectModel;

namespace Nortavex.Connector.Portal
{
    /// <summary>
    /// Контекст хранилища информационной базы для работы Портала
    /// </summary>
    public interface IPortalStorage : IConverterPortalStorage, IDisposable
    {
        /// <summary>
        /// Задача, которая немедленно выполняется после применения контекста
        /// </summary>
        Action OnCommitAction { get; set; }

        /// <summary>
        /// Применить контекст
        /// </summary>
        /// <returns>Результат выполнения выборки</returns>
        ResultSet Commit();

        /// <summary>
        /// Добавить запрос в контекст
        /// </summary>
        /// <param name="sql">Текст запроса</param>
        void AddSQL(string sql);


        /// <summary>
        /// Добавить запрос в контекст
        /// </summary>
        /// <param name="sql">Текст запроса</param>
        /// <param name="args">Параметры запроса</param>
        void AddSQL(string sql, params object[] args);

        /// <summary>
        /// Добавить запрос в контекст. Ошибка будет проигнорирована.
        /// </summary>
        /// <param name="sql">Текст запроса</param>
        void AddSQLIgnoreException(string sql);

        /// <summary>
        /// Добавить запрос в контекст. Ошибка будет проигнорирована.
        /// </summary>
        /// <param name="sql">Текст запроса</param>
        /// <param name="args">Параметры запроса</param>
        void AddSQLIgnoreException(string sql, params object[] args);

        /// <summary>
        /// Добавить команду выбора в контекст
        /// </summary>
        /// <param name="alias">Псевдоним результата</param>
        /// <param name="sql">Текст запроса</param>
        void AddSelect(string alias, string sql);

        /// <summary>
        /// Добавить команду удаления объекта информационной базы в контекст, без проверки прав доступа
        /// </summary>
        /// <param name="itemId">Идентификатор объекта</param>
        /// <param name="itemBoid">Тип объекта</param>
        void AddDeleteItemUnchecked(long itemId, long itemBoid);

        /// <summary>
        /// Поместить в корзину деятельность
        /// </summary>
        /// <param name="itemId">Идентификатор объекта</param>
        /// <param name="itemBoid">Тип объекта</param>
        /// <param name="userId">ID пользователя</param>
        void DeleteActivityToRecycleBin(long itemId, long itemBoid, long userId);

        /// <summary>
        /// Восстановить из корзины деятельность
        /// </summary>
        /// <param name="itemId">Идентификатор объекта</param>
        /// <param name="itemBoid">Тип объекта</param>
        void RestoreActivityFromRecycleBin(long itemId, long itemBoid);

        /// <summary>
        /// Поулчить текстовое представление объекта информационной базы.
        /// </summary>
        /// <param name="itemGuid">Глобальный идентификатор объекта</param>
        /// <returns>Текстовое представление объекта</returns>
        String GetResolverString(string itemGuid);

        /// <summary>
        /// Проверить и создать автоответ
        /// </summary>
        /// <param name="recipientId">ИД сотрудника- получателя письма</param>
        /// <param name="emailAddress">Адрес получателя</param>
        /// <param name="emailReplyToAddress">Адрес для ответа</param>
        /// <param name="receivedMailSubject">Тема полученного письма</param>
        /// <param name="receivedMailGuid">Guid полученного письма</param>
        void CheckAndCreateAutoReplyMail(long recipientId, string emailAddress, string emailReplyToAddress, string receivedMailSubject, string receivedMailGuid);

        /// <summary>
        /// Создать автоответ
        /// </summary>
        /// <param name="emailAccountId">ИД почтового ящика</param>
        /// <param name="emailReplyToAddress"> Адрес для ответа</param>
        /// <param name="receivedEmailSubject">Тема полученного письма</param>
        /// <param name="receivedEmailGuid">Guid полученного письма</param>
        void CreateAutoReplyMail(long emailAccountId, string emailReplyToAddress, string receivedEmailSubject, string receivedEmailGuid);

        /// <summary>
        /// Создать ответ об отказе в доставке
        /// </summary>
        /// <param name="emailAccount">Почтовый аккаунт из которого отправляется письмо об отказе в доставке</param>
        /// <param name="emailReplyToAddress">Адрес получателя письма</param>
        /// <param name="receivedEmailSubject">Тема письма</param>
        /// <param name="reasonKey">Код причины отказа в доставке</param>
        void CreateRejectReplyMail(EmailAccount emailAccount, string emailReplyToAddress, string receivedEmailSubject, string reasonKey);

        /// <summary>
        /// Удаляет информацию, учитывая условие существования записи в выборке.
        /// </summary>
        /// <param name="di">Информация для удаления объектов.</param>
        /// <param name="conditionSql">Условие выборки.</param>
        void PerformDeleteInfoIfSelectionExists(OblaTec.BW2Browser.DeleteInfo di, string conditionSql);

        /// <summary>
        /// Создать уведомление
        /// </summary>
        /// <param name="recipient">Получатель уведомления</param>
        /// <param name="itemId">ИД объекта, в контексте которого создается уведомление</param>
        /// <param name="itemBoid">Тип объекта, в контексте которого создается уведомление</param>
        /// <param name="subject">Тема уведомления</param>
        /// <param name="details">Текст уведомления, содержит параметры для {0} и {1}</param>
        /// <param name="privateDimensionId">ИД приватности</param>
        void CreateNotification(ItemUniqueId recipient, long itemId, long itemBoid, LocalizableMessage subject, LocalizableMessage details, long privateDimensionId);

        /// <summary>
        /// Создать уведомление с публичной приватностью
        /// </summary>
        /// <param name="recipient">Получатель уведомления</param>
        /// <param name="itemId">ИД объекта, в контексте которого создается уведомление</param>
        /// <param name="itemBoid">Тип объекта, в контексте которого создается уведомление</param>
        /// <param name="subject">Тема уведомления</param>
        /// <param name="details">Текст уведомления, содержит параметры для {0} и {1}</param>
        void CreateNotification(ItemUniqueId recipient, long itemId, long itemBoid, LocalizableMessage subject, LocalizableMessage details);

        /// <summary>
        /// Пометить объект как прочитанный/непрочитанный
        /// </summary>
        /// <param name="itemGuid">Глобальный идентификатор</param>
        /// <param name="itemBoid">Тип объекта</param>
        /// <param name="userId">ИД пользователя</param>
        /// <param name="isRead">Признак того что объект пометить как прочитанный/непрочитанный</param>		
        void SetItemRead(string itemGuid, long itemBoid, long userId, bool isRead);

        /// <summary>
        /// Пометить объект как прочитанный/непрочитанный
        /// </summary>
        /// <param name="itemId">Идентификатор</param>
        /// <param name="itemBoid">Тип объекта</param>
        /// <param name="userId">ИД пользователя</param>
        /// <param name="isRead">Признак того что объект пометить как прочитанный/непрочитанный</param>
        void SetItemRead(long itemId, long itemBoid, long userId, bool isRead);

        /// <summary>
        /// Получить ид сотрудника, который блокирует участие в командной работе.
        /// Если участие не заблокировано, вернет ноль.
        /// </summary>
        /// <param name="itemId">Ид. объекта</param>
        /// <returns>Ид. сотрудника.</returns>
        long GetBlockingUserId(long itemId);
    }
}
