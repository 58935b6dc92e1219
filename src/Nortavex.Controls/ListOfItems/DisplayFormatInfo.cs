/*
 * Pairs a format type name with a format string for column display.
 */
namespace Nortavex.Controls.ListOfItems
{

  public class DisplayFormatInfo
  {

    public string FormatTypeName { get; set; }

    public string FormatString { get; set; }

  }

}
