using Nortavex.Prime.AdminConsole.Models;
namespace Nortavex.Prime.AdminConsole.Views.Home
{
    /// <summary>
    /// The main window; its form is run as the application's main form.
    /// </summary>
    public interface IHomeView : IView<HomeViewModel>
    {
    }
}
