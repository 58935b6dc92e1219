/*
 * Display kinds for a list value, numbered 0 to 3, with None as the default zero.
 */
namespace Nortavex.Controls.ListOfItems
{
    public enum DisplayTypeEnum
    {
        None = 0,
        Percentage = 1,
        Picture = 2,
        HyperLink = 3
    }
}
