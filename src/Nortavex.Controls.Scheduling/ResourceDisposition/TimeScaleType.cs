namespace Nortavex.Controls.ResourceDisposition
{
	/// <summary>
	/// отображаемый интервал времени
	/// </summary>
	public enum TimeScaleType
	{
		/// <summary>
		/// час:минуты
		/// </summary>
		Minutes = 0,

		/// <summary>
		/// 1 час
		/// </summary>
		Hour = 1,

		/// <summary>
		/// 1 день
		/// </summary>
		Day = 2,

		/// <summary>
		/// 1 неделя
		/// </summary>
		Week = 3,

		/// <summary>
		/// 1 месяц
		/// </summary>
		Month = 4
	}
}
