/*
 * Holds a column caption as a text and an image.
 */
using System.Drawing;

namespace Nortavex.Controls.ListOfItems
{

  public class ColumnCaptionInfo
  {

    public string Text { get; set; }

    public Image Image { get; set; }

  }

}
