namespace Nortavex.Controls.ResourceDisposition
{
	/// <summary>
	/// тип причины, из-за которой у сотрудников нет свободного времени
	/// </summary>
	public enum TimeReasonType
	{
        /// <summary>
        /// Работа
        /// </summary>
        Work = 0,

        /// <summary>
        /// Выходной или праздник
        /// </summary>
        Holiday = 1,

		/// <summary>
		/// Отсутствие по какой либо причине
		/// </summary>
		Absence = 2
	}
}
