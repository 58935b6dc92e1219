/*
 * Navigation folder handling: reads business GUIDs as strings from an interactive context, takes a
 * folder filter as a long, and sets the navigation model.
 */
namespace Nortavex.Business.Common.Explorer
{
   using System.Collections.Generic;

   using OblaTec.BW2Browser;

   using Nortavex.Controls.Explorer;

   public interface INavigationItemFoldersController
   {
      IEnumerable<string> GetBusinessGuids(IInteractive interactive);

      void SetFolderFilter(long filterSQL);

      void SetNavModel(NavigationControlInfo navigationControlInfo);
   }
}
