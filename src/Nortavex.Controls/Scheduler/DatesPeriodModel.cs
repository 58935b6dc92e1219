using DevExpress.XtraLayout;
using Nortavex.Controls.ListOfItems.Grid;
using System;

namespace Nortavex.Controls.Scheduler
{
    /// <summary>
    /// Модель данных для диалога выбра периода дат
    /// </summary>
    public class DatesPeriodModel : ModalViewModel<DatesPeriodModelLayout, DatesPeriodModelItem>
    {
    }

    /// <summary>
    /// Данные для диалога выбра периода дат
    /// </summary>
    public class DatesPeriodModelItem
    {
        /// <summary>
        /// Тип выбора
        /// </summary>
        public DatesPeriodModelItemType Type { get; set; }

        /// <summary>
        /// Дата начала произвольного охвата
        /// </summary>
        public DateTime? BeginDateTime { get; set; }

        /// <summary>
        /// Дата окончания произвольного охвата
        /// </summary>
        public DateTime? EndDateTime { get; set; }
    }
}
