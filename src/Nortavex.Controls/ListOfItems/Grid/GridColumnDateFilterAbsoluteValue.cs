using Nortavex.Controls.Scheduler;

namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Значение поля даты, заданное при помощи диалога выбора дат
	/// </summary>
	public class GridColumnDateFilterAbsoluteValue : GridColumnDateFilterValue
	{
		/// <summary>
		/// A null Begin or End gives an open bound on that side.
		/// </summary>
		public override UnboundedDateTimeInterval GetInterval()
		{
			return new UnboundedDateTimeInterval(Begin, End);
		}

		/// <summary>
		/// Начало
		/// </summary>
		public System.DateTime? Begin
		{
			get;
			set;
		}

		/// <summary>
		/// Окончание
		/// </summary>
		public System.DateTime? End
		{
			get;
			set;
		}
	}
}
