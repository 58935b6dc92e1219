namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Сведения о действии в папке, которое ссылается на вариант фильтровки.
    /// </summary>
    public class NavigationItemFolderActionInfo : NavigationItemActionInfo, INavigationItemFolderMenuItem
    {
    }
}
