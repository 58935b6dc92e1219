namespace Nortavex.Controls.Explorer
{
    /// <summary>
    /// Main menu contract: badges can be refreshed and actions inserted at a given index.
    /// </summary>
    internal interface IMainMenu
    {
        /// <summary>
        /// Refreshes the badges.
        /// </summary>
        void RefreshBadges();

        /// <summary>
        /// Adds the action.
        /// </summary>
        void AddAction(int index, MainMenuActionItemInfo info);
    }
}
