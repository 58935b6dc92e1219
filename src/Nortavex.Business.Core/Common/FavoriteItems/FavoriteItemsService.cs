#region Using Directives

using System;
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;

#endregion

namespace Nortavex.Business.Common.FavoriteItems
{

    /// <summary>
    /// Provides the SQL instructions necessary to add to a user's favorites.
    /// </summary>
    public class FavoriteItemsService : IFavoriteItemsService
    {
        #region Instance Fields

        /// <summary>
        /// Supplies the database script and the current user for every favourites call.
        /// </summary>
        private Portal portal;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes an instance of the FavoriteItems class.
        /// </summary>
        /// <param name="portal"></param>
        public FavoriteItemsService(Portal portal)
        {
            this.portal = portal;
        }

        #endregion

        #region Instance Method

        /// <summary>
        /// Adds items to the the Item Quick Reference list.
        /// </summary>
        /// <param name="ItemIDs">Array of ItemIDs to quick reference.</param>
        /// <param name="BOIDs">Array of BOIDs of items to quick reference.</param>
        public void AddToFavorites(long[] ItemIDs, long[] BOIDs)
        {
            using (DBScript script = portal.CreateDBScript())
            {
                // ItemIDs must not be null; BOIDs is never read, so only ItemIDs decides what is
                // added.
                for (int i = 0; i <= ItemIDs.GetUpperBound(0); i++)
                {
                    // Create the mutation identity, which we need to register the new version being created
                    script.AddSQL($@"INSERT INTO tbw2Mutations (Mutation_Item_ID, Mutation_Item_BOID, Mutation_Session_ID) VALUES (0,0,0)");
                    // The result set name must match the placeholder used by the two statements
                    // below.
                    script.AddSelect("Mutations", this.portal.DBHelper.SelectLastIdentity("tbw2Mutations", "Mutation_ID", ""));

                    // Add the Favorite, using the mutation identity defined above
                    script.AddSQLIgnoreException(
                        @"INSERT INTO terpFavorites ( Favorite_Item_ID, Favorite_User_ID, Favorite_ItemVersion ) VALUES (" +
                        ItemIDs[i] + ", " + portal.User.ID + ", [{ResultSet.Mutations.Mutation_ID}])");

                    // The mutation row is removed after use; the favourite keeps its id as a
                    // version number only.
                    script.AddSQL("DELETE FROM tbw2Mutations WHERE Mutation_ID=[{ResultSet.Mutations.Mutation_ID}]");
                }

                // Nothing runs until Execute, so all queued statements run together.
                script.Execute();
            }
        }

        /// <summary>
        /// Removes given Items from the list of favorites by ItemID.
        /// </summary>
        /// <param name="ItemIDs">Array of ItemIDs to remove from the visible favorites list.</param>
        public void RemoveFromFavorites(long[] ItemIDs, long[] BOIDs)
        {
            using (DBScript script = portal.CreateDBScript())
            {
                // Deletes only the current user's rows; BOIDs is not used and missing favourites
                // are ignored.
                for (int i = 0; i <= ItemIDs.GetUpperBound(0); i++)
                {
                    script.AddSQLIgnoreException(@"DELETE FROM terpFavorites WHERE Favorite_Item_ID = " + ItemIDs[i] + @" AND Favorite_User_ID = " + portal.User.ID);
                }

                script.Execute();
            }
        }

        #endregion
    }

}
