/*
 * Asynchronously supplies the main menu actions for a given explorer controller, as an enumerable
 * of action objects.
 */
using System.Threading.Tasks;

namespace Nortavex.Business.Common.Explorer
{
   using System.Collections.Generic;


   using OblaTec.BW2Browser;

   using Nortavex.Controls.Explorer;

   public interface IMainMenuActionsService
   {
      Task<IEnumerable<IMainMenuAction>> GetMainMenuActions(IExplorerController explorerController);
   }
}
