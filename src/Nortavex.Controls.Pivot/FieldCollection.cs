/*
 * A list of Field objects that also carries the rectangle the group occupies. Its X, Y, Width and
 * Height write straight into that rectangle, which starts empty at the origin.
 */
using System.Drawing;
using System.Collections.Generic;

namespace Nortavex.Controls.Pivot
{
  public class FieldCollection : List<Field>
  {
    protected Rectangle m_Rect;

    public Rectangle Rect
    {
      get { return m_Rect; }
      set { m_Rect = value; }
    }

    public int X
    {
      get { return m_Rect.X; }
      set { m_Rect.X = value; }
    }

    public int Y
    {
      get { return m_Rect.Y; }
      set { m_Rect.Y = value; }
    }

    public int Width
    {
      get { return m_Rect.Width; }
      set { m_Rect.Width = value; }
    }

    public int Height
    {
      get { return m_Rect.Height; }
      set { m_Rect.Height = value; }
    }
    public FieldCollection()
    {
      m_Rect = new Rectangle(0, 0, 0, 0);
    }
  }
}
