using System.Windows.Forms;
using OblaTec.BW2Browser.Controls;
using Nortavex.Controls.MenuActions;

namespace Nortavex.Controls.Explorer
{
	/// <summary>
	/// Interface for view controlling portal items view
	/// </summary>
    public interface INavigationItemView
    {
		/// <summary>
		/// Closes the view and make item refresh
		/// </summary>
		void Close();

		/// <summary>
		/// Shows the portal item view provided in a parameter
		/// </summary>
		/// <param name="parent">Portal item view parent object</param>
		void Show(Control parent);

        /// <summary>
        /// Call <see cref="Control.OnKeyUp"/> method for the portal context view like under control was pressed some key
        /// </summary>
        /// <param name="e"></param>
        void DoKeyUp(KeyEventArgs e);

        /// <summary>
        /// Call <see cref="Control.OnKeyDown"/> method for the portal context view like under control was pressed some key
        /// </summary>
        /// <param name="e"></param>
        void DoKeyDown(KeyEventArgs e);

        /// <summary>
        /// Gets the business object GUID
        /// </summary>
        /// <returns>GUID</returns>
        string GetBusinessObjectGuid();

        /// <summary>
        /// Gets the key column name
        /// </summary>
        /// <returns>Key column name</returns>
        string GetIdColumn();

        /// <summary>
        /// Gets the menu provider.
        /// </summary>
        /// <returns> Menu Provider</returns>
        IMenuProvider GetMenuProvider();

        /// <summary>
        /// Gets the menu action controller.
        /// </summary>
        /// <returns> Menu action controller</returns>
        IMenuActionsController GetMenuActionsController();

        /// <summary>
        /// Refreshes the item shown in the view.
        /// </summary>
        void ItemRefresh();
    }
}
