// Stand-in for DevExpress.XtraPrinting.Shape (no registry serves DevExpress): a regular polygon
// (a triangle unless told otherwise) that a report shape draws in its bounds.
using System;
using System.Drawing;

namespace DevExpress.XtraPrinting.Shape
{
    public abstract class ShapeBase
    {
        /// <summary>The outline in the bounds, turned by the angle (degrees, counterclockwise).</summary>
        internal abstract PointF[] GetPoints(RectangleF bounds, float angle);
    }

    public class ShapePolygon : ShapeBase
    {
        public int NumberOfSides { get; set; } = 3;

        internal override PointF[] GetPoints(RectangleF bounds, float angle)
        {
            var sides = Math.Max(3, NumberOfSides);
            var points = new PointF[sides];
            var cx = bounds.X + bounds.Width / 2;
            var cy = bounds.Y + bounds.Height / 2;
            for (var i = 0; i < sides; i++)
            {
                var a = (90 + angle + 360.0 * i / sides) * Math.PI / 180;
                points[i] = new PointF(cx + (float)(Math.Cos(a) * bounds.Width / 2), cy - (float)(Math.Sin(a) * bounds.Height / 2));
            }

            return points;
        }
    }
}
