namespace Nortavex.Controls.CompanySite
{
    /// <summary>
    /// The dialog in which the user picks the company and site to work in.
    /// </summary>
    public interface ICompanySiteView : IModalView<CompanySiteLayout, CompanySiteItem, CompanySiteModel>
    {
    }
}
