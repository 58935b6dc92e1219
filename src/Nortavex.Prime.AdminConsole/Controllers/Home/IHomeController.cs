/*
 * Controller contract with one member, which returns the home view.
 */
using Nortavex.Prime.AdminConsole.Views.Home;
namespace Nortavex.Prime.AdminConsole.Controllers.Home
{
    public interface IHomeController : IController
    {
        IHomeView GetView();
    }
}
