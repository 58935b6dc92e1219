/*
 * Holds the settings for one column to add to a list: caption, bound field name, visibility, font,
 * display type and format, an optional value function, width limits and horizontal alignment. The
 * three widths are nullable, so each can be left unset.
 */
using System;
using System.Drawing;
using DevExpress.Utils;

namespace Nortavex.Controls.ListOfItems
{

  public class AddColumnInfo
  {

    public ColumnCaptionInfo Caption { get; set; }

    public string FieldName { get; set; }

    public bool IsHidden { get; set; }

    public string FontStyleName { get; set; }

    public Font ColumnFont { get; set; }

    public DisplayTypeEnum DisplayType { get; set; }

    public DisplayFormatInfo DisplayFormat { get; set; }

    public Func<object, object> CustomUnboundColumnDataFunc { get; set; }

    public int? Width { get; set; }

    public int? MinWidth { get; set; }

    public int? MaxWidth { get; set; }

    public HorzAlignment HorizontalAlignment { get; set; }

  }

}
