/*
 * Declares the favorites group command and places it on the ribbon's relations page, in a group
 * titled Favorites.
 */
namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
	public class FavoriteGroup : CommandGroup
	{
		public FavoriteGroup()
			: base( "FavoriteGroup", "Favorites", "GenFavourites" )
		{
			RibbonHints = "page=relations;group=FavoriteGroup;groupText=Favorites";
		}
	}
}
