/*
 * Loads and saves the customization layout of menu actions.
 */
using Nortavex.BW2Client.Extensions.MenuActions;

namespace Nortavex.Controls.MenuActions
{
    public interface IMenuActionsController
    {
        MenuActionsCustomizationLayout LoadLayout();

        void SaveLayout(MenuActionsCustomizationLayout layout);
    }
}
