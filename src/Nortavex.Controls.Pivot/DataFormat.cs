/*
 * String constants naming the quarter, month, weekday and week date parts.
 */
namespace Nortavex.Controls.Pivot
{
  public class DataFormat
  {
    public const string QUARTER = "quarter";
    public const string MONTH = "month";
    public const string WEEKDAY = "Weekday";
    public const string WEEK = "week";
  }
}
