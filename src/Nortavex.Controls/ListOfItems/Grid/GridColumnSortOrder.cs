/*
 * Sort direction for a grid column; ASC is 0 and so is the default.
 */
namespace Nortavex.Controls.ListOfItems.Grid
{
    public enum GridColumnSortOrder
    {
        ASC = 0,
        DESC = 1
    }
}
