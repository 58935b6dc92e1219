/*
 * Contract for the portal URL prompt; HomeController reads the model's Value back after
 * ShowDialog.
 */
using Nortavex.Prime.AdminConsole.Models;
namespace Nortavex.Prime.AdminConsole.Views.Home
{
    public interface IPortalUrlView : IView<PortalUrlModel>
    {
        void ShowDialog();
    }
}
