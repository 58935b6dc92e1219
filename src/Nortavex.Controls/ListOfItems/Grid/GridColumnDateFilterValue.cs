/*
 * Abstract base for a date filter value; XmlInclude lets XmlSerializer handle both derived kinds
 * through this type.
 */
using System.Xml.Serialization;

namespace Nortavex.Controls.ListOfItems.Grid
{
	/// <summary>
	/// Базовое значение поля даты
	/// </summary>
	[XmlInclude(typeof(GridColumnDateFilterAbsoluteValue))]
	[XmlInclude(typeof(GridColumnDateFilterRelativeValue))]
	public abstract class GridColumnDateFilterValue
	{
		public abstract UnboundedDateTimeInterval GetInterval();
	}
}
