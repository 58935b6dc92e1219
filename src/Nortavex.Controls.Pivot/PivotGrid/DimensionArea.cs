/*
 * Lists the two areas a dimension can take: column and row.
 */
namespace Nortavex.Controls.Pivot.PivotGrid
{
    public enum DimensionArea
    {
        Column,
        Row
    }
}
