/*
 * Contract for the about dialog: callers run Init with an AboutModel, then ShowDialog.
 */
using Nortavex.Prime.AdminConsole.Models;
namespace Nortavex.Prime.AdminConsole.Views.Home
{
    public interface IAboutView : IView<AboutModel>
    {
        void ShowDialog();
    }
}
